' Reprices the surgeon fee rows of one inpatient operation. The method takes the caller's surgeon
' table and runs one tax lookup. It then builds and runs one Oracle query per surgeon row over
' OleDb, which derives that surgeon's gross share and per-surgeon percentage, and copies the
' result into a new table of String columns. The pricing base comes from the package charge, the
' scheme charge, the standard operation charge or the caller's operationfee. The role's percentage
' or fixed amount from surgeonfee is split evenly among the active rows of the same role, a count
' taken in .NET before each query, and discount and net are then worked out in VB from the
' caller's discount percentage. One connection and one command serve every query in turn, each
' reader closed before the next, and EscapeSqlLiteral is applied to the string parameters that
' reach the SQL and to each surgeon code.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OleDb
Partial Public Class TheaterDAL
    ''' <summary>
    ''' Rebuilds the fee row of every surgeon in _dtSurgen for operation SurgCode. The output has
    ''' exactly one row per input row, in the same order. The pricing base is chosen once for the
    ''' whole call. A non-blank PkCode uses the package charge. Otherwise a non-blank ScCode uses
    ''' the scheme charge. Otherwise the standard operation charge is used. In the scheme and
    ''' standard modes a non-empty operationfee replaces the looked-up charge. Any exception is
    ''' logged and Nothing is returned, so callers must test for Nothing; no partly built table ever
    ''' comes back.
    ''' </summary>
    Public Function GetIPSurgenFeeDetailsEdit(ByVal _dtSurgen As DataTable, ByVal SurgCode As String, ByVal IpNo As String, ByVal Mh_code As String, _
                                              ByVal RmCat As String, ByVal operationfee As String, _
                                              Optional ByVal ScCode As String = "", _
                                              Optional ByVal InSlno As String = "", Optional ByVal PkCode As String = "") As DataTable
        ' _AppSettings supplies the connection string before Open and, in the Catch, the
        ' SaveTextToFile logger. The Finally block clears the reference, and because Finally runs
        ' after the Catch, the logger has already been used by the time it is cleared.
        Dim _AppSettings As New AppSettings
        ' The connection and the command are created before the Try, so the Finally block can
        ' reach them on every path. That includes a failure at Open and a failure in the very
        ' first query, where nothing else has been set up yet.
        Dim _OleDbConnection As OleDbConnection = New OleDbConnection
        ' A single command object serves the tax query and every per-surgeon query. Between
        ' executions only CommandText changes, and no parameters are ever attached, so the text
        ' assembled in _Query is the entire statement sent to Oracle each time.
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        ' _DataTable holds the current surgeon's pricing result. The loop replaces it with a fresh
        ' table on every pass. This first instance is the one the Finally block disposes when
        ' _dtSurgen has no rows and the loop body never runs.
        Dim _DataTable As DataTable = New DataTable
        ' _DataTableNew is the table returned on success. Its columns are added inside the Try,
        ' after Open succeeds. If Open fails, the table still has no columns, but in that case it
        ' is never returned, because the Catch returns Nothing.
        Dim _DataTableNew As DataTable = New DataTable
        ' Every query begins with a plain assignment to _Query and is then extended by
        ' concatenation. That first assignment discards the previous text, so nothing from the tax
        ' query or from the previous surgeon's query can leak into the next statement.
        Dim _Query As String = ""
        ' All the work, from escaping the parameters through the last surgeon's query, sits inside
        ' this one Try. Any exception therefore ends in the single Catch below, which logs it and
        ' makes the whole method return Nothing.
        Try
            ' Every value below is pasted into the SQL text between single quotes. Doubling each
            ' quote keeps a value such as O'Brien inside its literal. A parameter that is Nothing
            ' stays Nothing, and the .Trim calls that follow would then throw, which ends in the
            ' Catch and a Nothing result.
            SurgCode = EscapeSqlLiteral(SurgCode)
            ' IpNo reaches SQL only in package mode. There it is matched against PK_OPUKSLNOORIPNO
            ' of TRNS_PKSURCHARGE, together with PkCode and SurgCode, to find the package charge
            ' row.
            IpNo = EscapeSqlLiteral(IpNo)
            Mh_code = EscapeSqlLiteral(Mh_code)
            ' RmCat selects the surgeonfee row by RC_CODE in every mode, and the charge row in
            ' scheme and standard modes as well. The same surgeon and operation can therefore get
            ' different percentages and bases for different room categories.
            RmCat = EscapeSqlLiteral(RmCat)
            ' operationfee is escaped but never trimmed. The branches test it against an empty
            ' string, and VB compares Nothing as equal to an empty string, so a Nothing
            ' operationfee also selects the table lookup. A value made only of spaces is not equal
            ' to an empty string and is pasted into the SQL as the base.
            operationfee = EscapeSqlLiteral(operationfee)
            ' ScCode and PkCode default to empty strings, so a caller that omits them gets
            ' standard mode. An explicit Nothing instead reaches .Trim in the mode test inside the
            ' loop, raises NullReferenceException, and ends in the Catch with a Nothing result.
            ScCode = EscapeSqlLiteral(ScCode)
            PkCode = EscapeSqlLiteral(PkCode)
            ' The SQL below uses Oracle syntax (NVL, DECODE, the (+) outer join), so this
            ' connection string must point to an Oracle database.
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            ' A failed Open is caught below, and the method then returns Nothing without building
            ' any rows.
            _OleDbConnection.Open()
            ' The command must be bound to the opened connection before the first ExecuteReader.
            ' Every later query reuses this binding without reassigning Connection; only
            ' CommandText is changed between runs.
            _OleDbCommand.Connection = _OleDbConnection
            ' Columns.Add with only a name creates String columns. Every value assigned below,
            ' gross and net included, is therefore stored as text, and readers of the returned
            ' table must convert amounts back to numbers.
            _DataTableNew.Columns.Add("SurgType")
            ' The names added here are the keys used by every dr1(...) assignment below. An
            ' assignment to a name that is not added here makes the DataRow indexer throw
            ' ArgumentException, which ends in the Catch and discards the whole result.
            _DataTableNew.Columns.Add("SurgTypeCode")
            _DataTableNew.Columns.Add("do_code")
            _DataTableNew.Columns.Add("doc_name")
            _DataTableNew.Columns.Add("specialityName")
            _DataTableNew.Columns.Add("SpecialityCode")
            _DataTableNew.Columns.Add("insured")
            ' Saved, Removed and SternalClosure are copied from the incoming row in every branch
            ' of every mode, including the zero-priced and removed paths. The caller's flags
            ' therefore survive repricing unchanged, whichever pricing base is chosen.
            _DataTableNew.Columns.Add("Saved")
            _DataTableNew.Columns.Add("Removed")
            _DataTableNew.Columns.Add("SternalClosure")
            ' SRN_INCENTPER is copied from the incoming row in every branch. The pricing queries
            ' also return a constant 0 under that name, but the assignments read the caller's
            ' value, never the query's column of the same name.
            _DataTableNew.Columns.Add("SRN_INCENTPER")
            ' SRN_GROSS and SRN_OPPER come from the pricing query when a surgeonfee row exists,
            ' and are 0 on the zero-priced paths. SRN_DISCOUNT and SRN_NETAMOUNT are then computed
            ' in VB from that gross and the caller's SRN_DISPER, not in SQL.
            _DataTableNew.Columns.Add("SRN_GROSS")
            _DataTableNew.Columns.Add("SRN_OPPER")
            _DataTableNew.Columns.Add("SRN_DISCOUNT")
            _DataTableNew.Columns.Add("SRN_DISPER")
            _DataTableNew.Columns.Add("SRN_NETAMOUNT")
            ' TAXDESC, TAXCODE, TAXPER and SRN_TAXSPLITPER keep the caller's values in every
            ' branch. TOTTAX, TOTTAXCH and TOTTAXCR keep the caller's totals on a repriced row and
            ' become 0 on a zeroed row, except in the package-mode Case Else, which keeps them as
            ' they were.
            _DataTableNew.Columns.Add("TAXDESC")
            _DataTableNew.Columns.Add("TAXCODE")
            _DataTableNew.Columns.Add("TAXPER")
            _DataTableNew.Columns.Add("TOTTAX")
            _DataTableNew.Columns.Add("TOTTAXCH")
            _DataTableNew.Columns.Add("TOTTAXCR")
            _DataTableNew.Columns.Add("SRN_TAXSPLITPER")
            ' dttax is filled once, before the loop, by the first query run on the connection. It
            ' is local to this method and is not read or changed by anything inside the
            ' per-surgeon loop.
            Dim dttax As DataTable = New DataTable
            ' This loads the tax code, rate and split percentage of the operation for this
            ' Mh_code. The Oracle (+) outer join keeps an operation that has no tax code, with its
            ' tax columns coming back through NVL.
            _Query = " SELECT NVL(TAX.TXC_DESC , '') TAXDESC , NVL( TAX.TX_CODE , '') TAXCODE, NVL(TAX.TXN_SALPER, 0) TAXPER , NVL( SURMAST_MULTI.SRN_TAXSPLITPER , 0) SRN_TAXSPLITPER FROM TAX , SURMAST_MULTI WHERE  SURMAST_MULTI.SRC_TAXCODE  =  TAX.TX_CODE(+) "
            ' Mh_code and SurgCode are trimmed as they are pasted, so spaces around the caller's
            ' values do not affect matching. The same Trim is applied wherever these two values
            ' appear in the later per-surgeon queries.
            _Query += " AND  SURMAST_MULTI.SRC_MHCODE = '" & Mh_code.Trim() & "' "
            _Query += " AND  SURMAST_MULTI.SR_CODE = '" & SurgCode.Trim() & "' "

            ' A single command object runs every query in this method. Each reader is closed by
            ' its Using block before the CommandText is replaced, so the shared connection has no
            ' open reader when the next query runs.
            _OleDbCommand.CommandText = _Query
            ' If SURMAST_MULTI has no row for this operation and Mh_code, the reader simply
            ' returns no rows, dttax stays empty and the loop still runs. Only a query error, such
            ' as a failed connection or bad SQL, stops the method at this point.
            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                ' DataTable.Load creates the columns from the reader's schema when the table has
                ' none yet. dttax therefore needs no column definitions of its own, and its column
                ' names are the aliases in the SELECT list.
                dttax.Load(_OleDbDataReader)
            End Using
            ' An empty _dtSurgen yields a table with all the columns and no rows.
            For Each dr As DataRow In _dtSurgen.Rows

                ' dr1 takes the schema of _DataTableNew, so it already has every column added
                ' above. A cell that no branch assigns keeps the DBNull value that NewRow gives
                ' every column without a default.
                Dim dr1 As DataRow
                ' NewRow creates a detached row. It joins _DataTableNew only at Rows.Add after the
                ' branches. An exception inside a branch therefore never leaves a half-filled row
                ' in the table, and the Catch returns Nothing anyway.
                dr1 = _DataTableNew.NewRow()
                ' A new table is needed for every surgeon. DataTable.Load appends to the rows
                ' already in a table that has no primary key. If the table were reused, Rows(0)
                ' would still hold the first surgeon's result, and every later surgeon would get
                ' that gross and name.
                _DataTable = New DataTable
                ' Appending "" gives CStr a string even when the cell is DBNull. The code is
                ' escaped because it is pasted into several literals in the role query.
                Dim _SurgeonCode As String = EscapeSqlLiteral(CStr(dr.Item("SurgeonCode") & ""))
                ' Only rows with Removed = 0 are repriced. A removed surgeon keeps his identity
                ' and flags but gets zero amounts and zero tax totals (see the final Else).
                ' Removed rows are also left out of every divisor, so the remaining surgeons of
                ' that role share the whole percentage.
                If dr("Removed") = 0 Then
                    ' Package pricing takes precedence. When PkCode is given, ScCode and
                    ' operationfee are never consulted, and every active role is priced from
                    ' PK_OPERATIONAMT of the package charge row for this admission, package and
                    ' operation.
                    If PkCode.Trim.Length > 0 Then
                        ' The role code selects which surgeonfee columns set the share: CHIEF for
                        ' CHEIFSURG, 1STASST, 2NDASST and 3RDASST for the three assistants, and
                        ' GUEST for GUSTSURG. Any other code goes to Case Else.
                        Select Case dr.Item("SurgTypeCode")
                            ' Case labels are matched against the cell value as strings. The role
                            ' code must equal the label exactly, with no surrounding spaces, and
                            ' any other value goes to Case Else. The same literal appears in the
                            ' DataTable.Select filters that count the role's active rows, so the
                            ' label and the filter must be changed together.
                            Case "CHEIFSURG"
                                ' The outer SELECT renames the inline view's Percentage to
                                ' SRN_OPPER and lets DECODE pick SRN_GROSS from PercentageAmount
                                ' or Amount. The role and identity columns pass through from the
                                ' inline view, and the remaining columns are constants.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                ' A percentage share always wins over a fixed amount. The fixed
                                ' Amount is used only when the split percentage is 0 or NULL.
                                ' Example: SRN_CHIEFPER 0 and SRN_CHIEFAMOUNT 8000 with two chief
                                ' surgeons gives 4000 each. SRN_CHIEFPER 60 gives PercentageAmount
                                ' instead, even if an amount is also set.
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                ' These constant columns give every role query the same result
                                ' shape. After ExecuteReader the code reads only the role,
                                ' identity, SRN_GROSS and SRN_OPPER columns from the result.
                                ' Saved, Removed, SRN_INCENTPER and SRN_DISPER come from the
                                ' incoming row, and SRN_DISCOUNT is computed in VB.
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                ' do_code in the outer list is the constant surgeon code produced
                                ' inside the inline view, not a column of surgeonfee. The inline
                                ' view must keep that alias, or the outer SELECT fails with an
                                ' invalid identifier error.
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                ' The inline view reads the surgeonfee row and computes
                                ' PercentageAmount, Percentage and Amount from it. The outer query
                                ' only selects and renames those values, so the arithmetic lives
                                ' entirely in this inner SELECT.
                                _Query = _Query + "  FROM ( "
                                ' The nested parentheses give ((charge * role percentage) / 100) /
                                ' active count. The third opening parenthesis starts the scalar
                                ' subquery that returns the package charge, and it closes just
                                ' before the multiplication by the role percentage.
                                _Query = _Query + "                         SELECT ( ( ("
                                ' The package base is PK_OPERATIONAMT of the package charge row.
                                ' That row is matched on admission number, package code and
                                ' operation code, with PKC_IPOP = 'I'. It is a scalar subquery, so
                                ' more than one matching row raises an Oracle error and the method
                                ' returns Nothing.
                                _Query = _Query + " SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                                ' PKC_IPOP is fixed to 'I', so only the inpatient package rows for
                                ' this IpNo, package and operation are considered when looking up
                                ' the charge.
                                _Query = _Query + "                                 FROM TRNS_PKSURCHARGE "
                                _Query = _Query + "                                WHERE PKC_IPOP = 'I' "
                                _Query = _Query + "                                      AND PK_OPUKSLNOORIPNO = "
                                _Query = _Query + "                                             '" & IpNo.Trim() & "' "
                                _Query = _Query + "                                      AND PK_CODE = '" & PkCode.Trim & "' "
                                _Query = _Query + "                                      AND SR_CODE = '" & SurgCode.Trim() & "' "
                                _Query = _Query + "                    )"
                                ' Package mode has no outer NVL around this expression. With no
                                ' matching TRNS_PKSURCHARGE row, the subquery yields NULL and
                                ' PercentageAmount becomes NULL. When SRN_CHIEFPER is non-zero,
                                ' DECODE then returns NULL as SRN_GROSS, so the package charge row
                                ' is expected to exist.
                                _Query = _Query + "           * NVL (SRN_CHIEFPER, 0))"
                                ' The role's share is split evenly among the active rows of this
                                ' role. The count is computed in .NET and written into the SQL
                                ' text as a literal. It includes the current row, because only
                                ' rows with Removed = 0 reach this point. Example: package charge
                                ' 50000, SRN_CHIEFPER 60, two active chief surgeons gives (50000 *
                                ' 60 / 100) / 2 = 15000 each.
                                _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & ""
                                ' Example: with three active chief surgeons, the text appended
                                ' here becomes "/ 3". A package charge of 45000 with SRN_CHIEFPER
                                ' 50 then gives (45000 * 50 / 100) / 3 = 7500 for each chief
                                ' surgeon.
                                _Query = _Query + "           AS PercentageAmount,"
                                ' SRN_OPPER is the per-surgeon percentage after the split.
                                ' Example: SRN_CHIEFPER 60 over two chief surgeons stores 30 on
                                ' each row.
                                _Query = _Query + "        (NVL (SRN_CHIEFPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & ") AS Percentage,"
                                ' A fixed amount is split the same way as the percentage. Example:
                                ' SRN_CHIEFAMOUNT 9000 over three chief surgeons gives 3000 each.
                                ' It is used only when the percentage is 0.
                                _Query = _Query + "        (NVL (SRN_CHIEFAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & ") AS Amount,"
                                ' SurgType and SurgTypeCode are literals for this Case. On a
                                ' priced row the role name shown comes from the query, and the
                                ' role code always equals the Case label, whatever SurgTypeName
                                ' the caller had.
                                _Query = _Query + "                             'Chief Surgeon' AS SurgType,"
                                _Query = _Query + "                             'CHEIFSURG' AS SurgTypeCode,"
                                ' The surgeon code is written into the result as a constant
                                ' column, so do_code in the output always equals the incoming
                                ' SurgeonCode.
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                ' The name and speciality are looked up again from doctor and
                                ' speciality. An unknown code gives NULL here, unlike the Else
                                ' branch, which keeps the caller's values.
                                _Query = _Query + "        (SELECT doc_name"
                                ' Each doctor lookup is a scalar subquery on DO_CODE. A code that
                                ' matched more than one doctor row would make Oracle raise an
                                ' error, and the method would then return Nothing for every
                                ' surgeon.
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                ' The speciality name joins speciality to doctor on SP_CODE. A
                                ' doctor whose SP_CODE has no speciality row gets a NULL name,
                                ' while SpecialityCode, read from doctor alone, still returns the
                                ' doctor's own code.
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode"
                                ' The role percentages and fixed amounts come from one surgeonfee
                                ' row for the operation, Mh_code and room category. If none
                                ' exists, the query returns no rows and the Else below prices the
                                ' surgeon at 0. If several exist, only Rows(0) is used.
                                _Query = _Query + "   FROM surgeonfee"
                                ' The three filters on surgeonfee are the same in every branch of
                                ' every mode. The role percentages and fixed amounts therefore do
                                ' not depend on which pricing base is used, only on operation,
                                ' Mh_code and room category.
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                ' The closing parenthesis ends the inline view opened after the
                                ' outer FROM. RmCat is already a String, so ToString returns the
                                ' same text before Trim is applied.
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                ' Setting CommandText replaces the tax query or the previous
                                ' surgeon's query. The reader of that earlier query has already
                                ' been closed by its Using block, so the shared connection is free
                                ' for this execution.
                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    ' Because _DataTable was replaced at the top of this pass,
                                    ' after Load it holds only this surgeon's result rows. Rows(0)
                                    ' below is therefore this surgeon's priced row and never a
                                    ' leftover from an earlier pass.
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' A returned row means a surgeonfee entry exists. Name, speciality
                                ' and amounts then come from the query, and the flags, incentive,
                                ' discount percentage and all tax fields come from the incoming
                                ' row.
                                If _DataTable.Rows.Count > 0 Then
                                    ' The do_code literal was built from the escaped surgeon code,
                                    ' and Oracle reads a doubled quote inside a literal as a
                                    ' single quote. The value stored here therefore equals the
                                    ' caller's SurgeonCode text.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    ' Saved, Removed and SternalClosure come from the incoming row
                                    ' and are never taken from the query.
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    ' SRN_GROSS and SRN_OPPER arrive as numeric values and are
                                    ' stored through the String columns as their .NET text form. A
                                    ' share such as 50 / 3 is kept with every decimal place the
                                    ' provider returned, because no rounding is done in this
                                    ' method.
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    ' Repricing changes the gross, but the incentive and discount
                                    ' percentages the caller entered stay as they were. The new
                                    ' discount below is derived from this kept SRN_DISPER and the
                                    ' new gross.
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' The discount applies only for a discount percentage above 0;
                                    ' zero or negative leaves net equal to gross. Example: gross
                                    ' 15000 with SRN_DISPER 10 gives discount 1500 and net 13500.
                                    If dr("SRN_DISPER") > 0 Then
                                        ' The net is gross minus the discount percentage of gross.
                                        ' Example: gross 4000 and SRN_DISPER 25 gives 4000 - 1000
                                        ' = 3000.
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        ' CDbl on the percentage makes both products Double, so
                                        ' the discount is computed in floating point. Example:
                                        ' SRN_DISPER 12.5 on a gross of 8000 gives 1000 here, and
                                        ' the net line above gives 7000.
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        ' This path also covers a negative SRN_DISPER. The
                                        ' discount is set to 0 and net equals gross, so a negative
                                        ' percentage never raises the net above gross.
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    ' The tax fields are copied unchanged from the incoming row;
                                    ' they are not recomputed from the new gross or net.
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the role name comes from the
                                    ' caller's SurgTypeName column, while the output column is
                                    ' named SurgType. The input table must have a SurgTypeName
                                    ' column, or this assignment throws and the method returns
                                    ' Nothing.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    ' The four amounts are zeroed. A surgeon whose operation has
                                    ' no fee setup for this Mh_code and room category is priced at
                                    ' nothing, rather than keeping the amounts the caller's row
                                    ' held before.
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    ' The tax totals are zeroed together with the amounts. The tax
                                    ' description, code and rate are kept, so the row still shows
                                    ' which tax would apply if the surgeon were priced.
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If
                            ' First assistant in package mode. The share is SRN_1STASSTPER of the
                            ' package charge, split among the active ASTSURG01 rows.
                            Case "ASTSURG01"
                                ' The first-assistant query has the same shape as the chief
                                ' surgeon's. Only the surgeonfee columns SRN_1STASSTPER and
                                ' SRN_1STASSTAMOUNT, the role literals and the role code counted
                                ' in _dtSurgen differ.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                _Query = _Query + "                         SELECT ( ( ("
                                _Query = _Query + " SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                                _Query = _Query + "                                 FROM TRNS_PKSURCHARGE "
                                _Query = _Query + "                                WHERE PKC_IPOP = 'I' "
                                _Query = _Query + "                                      AND PK_OPUKSLNOORIPNO = "
                                _Query = _Query + "                                             '" & IpNo.Trim() & "' "
                                _Query = _Query + "                                      AND PK_CODE = '" & PkCode.Trim & "' "
                                _Query = _Query + "                                      AND SR_CODE = '" & SurgCode.Trim() & "' "
                                _Query = _Query + "                    )"
                                ' The first assistant's share of the package charge is
                                ' SRN_1STASSTPER percent of it. Without a package charge row this
                                ' product is NULL, as in the chief surgeon branch, because there
                                ' is no outer NVL here either.
                                _Query = _Query + "           * NVL (SRN_1STASSTPER, 0))"
                                ' Example: package charge 50000, SRN_1STASSTPER 20, two first
                                ' assistants gives (50000 * 20 / 100) / 2 = 5000 each.
                                _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & ""
                                _Query = _Query + "           AS PercentageAmount,"
                                ' Example: SRN_1STASSTPER 20 over two active first assistants
                                ' stores 10 in SRN_OPPER for each of them.
                                _Query = _Query + "        (NVL (SRN_1STASSTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & ") AS Percentage,"
                                ' Example: SRN_1STASSTPER 0 and SRN_1STASSTAMOUNT 6000 over two
                                ' first assistants makes DECODE take the Amount, 3000 each,
                                ' instead of any share of the package charge.
                                _Query = _Query + "        (NVL (SRN_1STASSTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & ") AS Amount,"

                                _Query = _Query + "                             'Assistant Surgeon01' AS SurgType,"
                                _Query = _Query + "                             'ASTSURG01' AS SurgTypeCode,"
                                ' The surgeon code is pasted as a literal into the select list and
                                ' into each doctor lookup. It was escaped when read from the
                                ' incoming row, so a quote in the code stays inside its literal.
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    ' The reader is closed at End Using before the branch assigns
                                    ' any values. The connection is then free for the next
                                    ' surgeon's query on the same command.
                                    _DataTable.Load(_OleDbDataReader)
                                End Using


                                ' The surgeonfee row exists, so the first assistant is priced from
                                ' the query, with the flags and tax fields taken from the incoming
                                ' row.
                                If _DataTable.Rows.Count > 0 Then
                                    ' On this path the role name is the query literal 'Assistant
                                    ' Surgeon01', not the caller's SurgTypeName, and the role code
                                    ' is always ASTSURG01.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    ' SRN_GROSS here is whichever value DECODE chose. It is the
                                    ' split package share when SRN_1STASSTPER is non-zero,
                                    ' otherwise the split fixed amount.
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' Example: gross 5000 with SRN_DISPER 10 gives discount 500
                                    ' and net 4500.
                                    If dr("SRN_DISPER") > 0 Then
                                        ' The net is computed before the discount, but both lines
                                        ' read the same gross and percentage. Swapping the two
                                        ' lines would not change either stored value.
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the identity comes from the caller's
                                    ' row. SurgTypeName supplies the role name, and SurgeonCode
                                    ' supplies do_code without passing through the query.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    ' Gross and SRN_OPPER are both zeroed, so this row adds
                                    ' nothing to any sum of those columns over the returned table.
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    ' TOTTAX and its charge and credit parts are set to 0,
                                    ' matching the zero net amount stored on this row.
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If
                            ' Second assistant in package mode. The share is SRN_2NDASSTPER of the
                            ' package charge, split among the active ASTSURG02 rows.
                            Case "ASTSURG02"
                                ' The second-assistant query repeats the package shape with
                                ' SRN_2NDASSTPER and SRN_2NDASSTAMOUNT. The active count is taken
                                ' over ASTSURG02 rows only, so adding or removing surgeons of
                                ' another role never changes this share.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                _Query = _Query + "                         SELECT ( ( ("
                                _Query = _Query + " SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                                _Query = _Query + "                                 FROM TRNS_PKSURCHARGE "
                                _Query = _Query + "                                WHERE PKC_IPOP = 'I' "
                                _Query = _Query + "                                      AND PK_OPUKSLNOORIPNO = "
                                _Query = _Query + "                                             '" & IpNo.Trim() & "' "
                                _Query = _Query + "                                      AND PK_CODE = '" & PkCode.Trim & "' "
                                _Query = _Query + "                                      AND SR_CODE = '" & SurgCode.Trim() & "' "
                                _Query = _Query + "                    )"
                                ' The package charge times SRN_2NDASSTPER, still to be divided by
                                ' 100 and by the active count on the next line.
                                _Query = _Query + "           * NVL (SRN_2NDASSTPER, 0))"
                                ' Example: package charge 50000, SRN_2NDASSTPER 10, one second
                                ' assistant gives 5000.
                                _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & ""
                                _Query = _Query + "           AS PercentageAmount,"
                                ' Example: SRN_2NDASSTPER 10 with one active second assistant
                                ' stores 10. With two second assistants, each stores 5.
                                _Query = _Query + "        (NVL (SRN_2NDASSTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & ") AS Percentage,"
                                ' The fixed second-assistant amount is divided by the same count.
                                ' Example: SRN_2NDASSTAMOUNT 2500 over one assistant gives 2500
                                ' when SRN_2NDASSTPER is 0.
                                _Query = _Query + "        (NVL (SRN_2NDASSTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & ") AS Amount,"
                                ' The role name literal is what the output SurgType shows on a
                                ' priced second-assistant row.
                                _Query = _Query + "                             'Assistant Surgeon02' AS SurgType,"
                                _Query = _Query + "                             'ASTSURG02' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the second assistant's gross and
                                ' SRN_OPPER come from the query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' Identity and role columns come from the query on this path,
                                    ' with SurgTypeCode always ASTSURG02.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    ' Example: a package charge of 50000 and SRN_2NDASSTPER 10
                                    ' with one second assistant stores 5000 as the gross and 10 as
                                    ' SRN_OPPER.
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' The discount and net are derived from the new gross. A zero
                                    ' discount percentage leaves net equal to gross.
                                    If dr("SRN_DISPER") > 0 Then
                                        ' Example: a gross of 5000 with SRN_DISPER 4 gives a
                                        ' discount of 200 and a net of 4800.
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' The zero-priced second-assistant row keeps the caller's
                                    ' identity and display values, taken straight from the
                                    ' incoming row.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    ' Gross and SRN_OPPER are 0 here, whatever the caller's row
                                    ' held before this call.
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If
                            ' Third assistant in package mode. The share is SRN_3RDASSTPER of the
                            ' package charge, split among the active ASTSURG03 rows.
                            Case "ASTSURG03"
                                ' The third-assistant query uses SRN_3RDASSTPER and
                                ' SRN_3RDASSTAMOUNT. Everything else matches the other package
                                ' role queries, including the package charge subquery and the
                                ' surgeonfee filters.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                _Query = _Query + "                         SELECT ( ( ("
                                _Query = _Query + " SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                                _Query = _Query + "                                 FROM TRNS_PKSURCHARGE "
                                _Query = _Query + "                                WHERE PKC_IPOP = 'I' "
                                _Query = _Query + "                                      AND PK_OPUKSLNOORIPNO = "
                                _Query = _Query + "                                             '" & IpNo.Trim() & "' "
                                _Query = _Query + "                                      AND PK_CODE = '" & PkCode.Trim & "' "
                                _Query = _Query + "                                      AND SR_CODE = '" & SurgCode.Trim() & "' "
                                _Query = _Query + "                    )"
                                ' This is the third assistant's share of the package charge before
                                ' it is divided by 100 and split by the active count.
                                _Query = _Query + "           * NVL (SRN_3RDASSTPER, 0))"
                                ' Example: package charge 60000, SRN_3RDASSTPER 5, two third
                                ' assistants gives (60000 * 5 / 100) / 2 = 1500 each.
                                _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & ""
                                _Query = _Query + "           AS PercentageAmount,"
                                ' Example: SRN_3RDASSTPER 5 over two third assistants stores 2.5
                                ' on each row.
                                _Query = _Query + "        (NVL (SRN_3RDASSTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & ") AS Percentage,"
                                ' Example: SRN_3RDASSTAMOUNT 1000 over three third assistants
                                ' gives 333.33 recurring, as Oracle returns it, when
                                ' SRN_3RDASSTPER is 0.
                                _Query = _Query + "        (NVL (SRN_3RDASSTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & ") AS Amount,"
                                ' The role literals fix the output role name and role code for a
                                ' priced third assistant.
                                _Query = _Query + "                             'Assistant Surgeon03' AS SurgType,"
                                _Query = _Query + "                             'ASTSURG03' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                ' This query runs once for each active third-assistant row, and
                                ' each run recounts the role in _dtSurgen. The count is the same
                                ' on every run, because the input rows are not changed inside the
                                ' loop.
                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the third assistant's amounts come
                                ' from the query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' These values come from Rows(0) of the third assistant's
                                    ' result.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' Example: gross 1500 with SRN_DISPER 20 gives discount 300
                                    ' and net 1200.
                                    If dr("SRN_DISPER") > 0 Then
                                        ' Example: a gross of 1500 with SRN_DISPER 100 gives a
                                        ' discount of 1500 and a net of 0.
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the third assistant keeps the
                                    ' caller's identity and gets zero amounts.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If
                            ' Guest surgeon in package mode. The share is SRN_GUESTPER of the
                            ' package charge, split among the active GUSTSURG rows.
                            Case "GUSTSURG"
                                ' The guest query uses SRN_GUESTPER and SRN_GUESTAMOUNT and counts
                                ' the active GUSTSURG rows. The role code is used as it stands in
                                ' both the Case label and the count filter.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                _Query = _Query + "                         SELECT ( ( ("
                                _Query = _Query + " SELECT NVL (PK_OPERATIONAMT, 0) SRN_AMOUNT "
                                _Query = _Query + "                                 FROM TRNS_PKSURCHARGE "
                                _Query = _Query + "                                WHERE PKC_IPOP = 'I' "
                                _Query = _Query + "                                      AND PK_OPUKSLNOORIPNO = "
                                _Query = _Query + "                                             '" & IpNo.Trim() & "' "
                                _Query = _Query + "                                      AND PK_CODE = '" & PkCode.Trim & "' "
                                _Query = _Query + "                                      AND SR_CODE = '" & SurgCode.Trim() & "' "
                                _Query = _Query + "                    )"
                                ' This is the guest's share of the package charge, before it is
                                ' divided by 100 and by the guest count.
                                _Query = _Query + "           * NVL (SRN_GUESTPER, 0))"
                                ' Example: package charge 50000, SRN_GUESTPER 15, one guest gives
                                ' 7500. With SRN_GUESTPER 0, SRN_GUESTAMOUNT is used instead.
                                _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & ""
                                _Query = _Query + "           AS PercentageAmount,"
                                ' Example: SRN_GUESTPER 15 over two guests stores 7.5 in SRN_OPPER
                                ' for each of them.
                                _Query = _Query + "        (NVL (SRN_GUESTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & ") AS Percentage,"
                                ' Example: SRN_GUESTAMOUNT 4000 over two guests gives 2000 each
                                ' when SRN_GUESTPER is 0.
                                _Query = _Query + "        (NVL (SRN_GUESTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & ") AS Amount,"
                                _Query = _Query + "                             'Guest Surgeon' AS SurgType,"
                                _Query = _Query + "                             'GUSTSURG' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the guest's amounts come from the
                                ' query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' A priced guest row shows the literal role name 'Guest
                                    ' Surgeon' from the query, together with the doctor table's
                                    ' name and speciality.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' The discount applies only above 0 percent; net is gross
                                    ' minus the discount.
                                    If dr("SRN_DISPER") > 0 Then
                                        ' Example: a gross of 7500 with SRN_DISPER 20 gives a
                                        ' discount of 1500 and a net of 6000.
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' Without a surgeonfee row, the guest keeps the caller's
                                    ' identity and is priced at zero.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If
                            ' This covers a role code other than the five priced ones, in package
                            ' mode. Unlike the scheme and standard modes, which zero such rows,
                            ' this branch keeps the incoming discount, net amount and tax totals
                            ' as they were.
                            Case Else
                                ' No query runs for this row, and every value assigned here comes
                                ' straight from the incoming row.
                                dr1("SurgType") = dr("SurgTypeName")
                                dr1("SurgTypeCode") = dr("SurgTypeCode")
                                dr1("do_code") = dr("SurgeonCode")
                                dr1("doc_name") = dr("doc_name")
                                dr1("specialityName") = dr("specialityName")
                                dr1("SpecialityCode") = dr("SpecialityCode")
                                dr1("Saved") = dr("Saved")
                                dr1("Removed") = dr("Removed")
                                dr1("SternalClosure") = dr("SternalClosure")
                                dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                ' SRN_DISCOUNT and SRN_NETAMOUNT are taken as the caller left
                                ' them. They are not recomputed from SRN_DISPER here.
                                dr1("SRN_DISCOUNT") = dr("SRN_DISCOUNT")
                                dr1("SRN_NETAMOUNT") = dr("SRN_NETAMOUNT")
                                dr1("SRN_DISPER") = dr("SRN_DISPER")
                                dr1("TAXDESC") = dr("TAXDESC")
                                dr1("TAXCODE") = dr("TAXCODE")
                                dr1("TAXPER") = dr("TAXPER")
                                dr1("TOTTAX") = dr("TOTTAX")
                                dr1("TOTTAXCH") = dr("TOTTAXCH")
                                dr1("TOTTAXCR") = dr("TOTTAXCR")
                                dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                        End Select
                    ElseIf ScCode.Trim().Length > 0 Then
                        ' Scheme mode: the base is operationfee when one is given, else the scheme
                        ' charge for ScCode. The role columns and the split rule are the same as
                        ' in package mode.
                        Select Case dr.Item("SurgTypeCode")
                            ' The scheme chief-surgeon query keeps the package shape. It replaces
                            ' the package charge subquery with operationfee or SUROPERATIONscheme,
                            ' and wraps PercentageAmount in nvl.
                            Case "CHEIFSURG"

                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                ' In scheme mode a given operationfee is used as the base instead
                                ' of SUROPERATIONscheme. It is placed inside quotes and
                                ' multiplied, so Oracle converts it to a number. Text that is not
                                ' a number makes the query fail, and the whole method returns
                                ' Nothing. Example: operationfee "30000", SRN_CHIEFPER 50, one
                                ' chief surgeon gives 15000.
                                If operationfee <> "" Then
                                    ' The fee text is pasted between quotes, and the count literal
                                    ' follows on the next line. Example: operationfee "12000",
                                    ' SRN_CHIEFPER 25 and two chief surgeons give ((12000 * 25) /
                                    ' 100) / 2 = 1500 each.
                                    _Query = _Query + "                      SELECT  nvl(  ( ( '" & operationfee & "'  * NVL (SRN_CHIEFPER, 0)) "
                                    ' The trailing ",0)" closes the nvl opened before the fee, so
                                    ' a NULL product would come back as 0 instead of NULL.
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                Else
                                    ' The scheme charge is keyed by operation, room category,
                                    ' Mh_code and ScCode. It is a scalar subquery, so it must
                                    ' match at most one row; more than one raises an Oracle error
                                    ' and the method returns Nothing. The outer nvl turns a
                                    ' missing scheme row into a gross of 0 rather than NULL.
                                    _Query = _Query + "                      SELECT  nvl(  ( ( (SELECT NVL (SUROPERATIONscheme.SRN_AMOUNT, 0)"
                                    _Query = _Query + "               FROM SUROPERATIONscheme"
                                    _Query = _Query + "              WHERE     SUROPERATIONscheme.SR_CODE = '" + SurgCode.Trim + "'"
                                    _Query = _Query + "                    AND SUROPERATIONscheme.RC_CODE = '" + (RmCat.ToString.Trim) + "'"
                                    ' sc_code is matched against the trimmed ScCode, so the scheme
                                    ' row must carry exactly that code for the charge to be found.
                                    _Query = _Query + "                    AND SUROPERATIONscheme.SRC_MHCODE = '" + Mh_code.Trim + "' and SUROPERATIONscheme.sc_code='" + ScCode.Trim + "' )"
                                    _Query = _Query + "           * NVL (SRN_CHIEFPER, 0))"
                                    ' Example: a scheme charge of 30000, SRN_CHIEFPER 40 and one
                                    ' chief surgeon give nvl(((30000 * 40) / 100) / 1, 0) = 12000.
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                End If
                                ' The split percentage is wrapped in nvl, so a NULL SRN_CHIEFPER
                                ' gives 0, and DECODE then falls back to the split fixed amount.
                                _Query = _Query + "        nvl(NVL (SRN_CHIEFPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & ",0) AS Percentage,"
                                ' The fixed amount is wrapped in nvl too. Its inner NVL already
                                ' turns a NULL amount into 0, so with no amount set the result is
                                ' 0 divided by the count, which is 0.
                                _Query = _Query + "        nvl((NVL (SRN_CHIEFAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & "),0) AS Amount,"
                                _Query = _Query + "                             'Chief Surgeon' AS SurgType,"
                                _Query = _Query + "                             'CHEIFSURG' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                ' In scheme mode the inline view adds its own zero copay columns
                                ' after SpecialityCode. The outer query still outputs its own
                                ' constant columns of the same names.
                                _Query = _Query + "           SpecialityCode,"
                                _Query = _Query + "        0 AS InsCopayPercent,"
                                _Query = _Query + "        0 AS SchmeCopayPercent"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"


                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the chief surgeon's scheme price
                                ' comes from the query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' The scheme price fills gross and SRN_OPPER. The identity
                                    ' columns come from the doctor lookups, as in package mode.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' Example: scheme charge 20000, SRN_CHIEFPER 50, one chief
                                    ' surgeon, SRN_DISPER 10 gives gross 10000, discount 1000 and
                                    ' net 9000.
                                    If dr("SRN_DISPER") > 0 Then
                                        ' The discount uses the scheme-derived gross. Example: a
                                        ' gross of 12000 with SRN_DISPER 15 gives a discount of
                                        ' 1800 and a net of 10200.
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If

                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row for this operation, Mh_code and room
                                    ' category, the chief surgeon is priced at 0 even if a scheme
                                    ' charge exists. The charge is read inside the surgeonfee
                                    ' query, so no surgeonfee row means no result row at all.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If

                            ' First assistant in scheme mode.
                            Case "ASTSURG01"
                                ' The scheme first-assistant query mirrors the scheme
                                ' chief-surgeon query, using SRN_1STASSTPER and SRN_1STASSTAMOUNT.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                ' A given operationfee replaces the scheme charge. Example:
                                ' "20000" with SRN_1STASSTPER 20 and two first assistants gives
                                ' 2000 each.
                                If operationfee <> "" Then
                                    ' The fee literal is multiplied by the first-assistant
                                    ' percentage. The outer nvl and the count follow on the next
                                    ' line.
                                    _Query = _Query + "                    SELECT    nvl(   ( ( '" & operationfee & "' * NVL (SRN_1STASSTPER, 0)) "
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                Else
                                    ' The scheme charge for this operation, room category, Mh_code
                                    ' and ScCode. A missing row gives a percentage gross of 0
                                    ' through the outer nvl.
                                    _Query = _Query + "                    SELECT    nvl(   ( ( (SELECT NVL (SUROPERATIONscheme.SRN_AMOUNT, 0)"
                                    _Query = _Query + "               FROM SUROPERATIONscheme"
                                    _Query = _Query + "              WHERE     SUROPERATIONscheme.SR_CODE = '" + SurgCode.Trim + "'"
                                    _Query = _Query + "                    AND SUROPERATIONscheme.RC_CODE = '" + (RmCat.ToString.Trim) + "'"
                                    ' The unqualified sc_code resolves to SUROPERATIONscheme,
                                    ' because that is the only table in this subquery's FROM
                                    ' clause.
                                    _Query = _Query + "                    AND SUROPERATIONscheme.SRC_MHCODE = '" + Mh_code.Trim + "' and sc_code='" + ScCode.Trim & "')"
                                    _Query = _Query + "           * NVL (SRN_1STASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                End If
                                ' The per-surgeon percentage stored in SRN_OPPER. Example: 20 over
                                ' two first assistants gives 10.
                                _Query = _Query + "        (NVL (SRN_1STASSTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & ") AS Percentage,"
                                ' Example: SRN_1STASSTPER 0 with SRN_1STASSTAMOUNT 2000 over one
                                ' first assistant gives a gross of 2000, whatever the scheme
                                ' charge is.
                                _Query = _Query + "        (NVL (SRN_1STASSTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & ") AS Amount,"
                                _Query = _Query + "                             'Assistant Surgeon01' AS SurgType,"
                                _Query = _Query + "                             'ASTSURG01' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                ' As with the chief surgeon, the scheme inline view carries zero
                                ' copay columns after SpecialityCode.
                                _Query = _Query + "           SpecialityCode,"
                                _Query = _Query + "        0 AS InsCopayPercent,"
                                _Query = _Query + "        0 AS SchmeCopayPercent"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the first assistant's amounts come
                                ' from the query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' A priced scheme first assistant shows the query's role
                                    ' literal and the doctor table's name and speciality.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' The net is gross less the discount percentage of gross; with
                                    ' no discount, net equals gross.
                                    If dr("SRN_DISPER") > 0 Then
                                        ' Example: a gross of 2000 with SRN_DISPER 10 gives a
                                        ' discount of 200 and a net of 1800.
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If

                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the first assistant gets zero
                                    ' amounts and keeps the caller's identity.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If

                            ' Second assistant in scheme mode.
                            Case "ASTSURG02"
                                ' The scheme second-assistant query differs from the first
                                ' assistant's only in the surgeonfee columns, the role literals
                                ' and the counted role code.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                ' A given operationfee replaces the scheme charge. Example:
                                ' "20000" with SRN_2NDASSTPER 10 and one second assistant gives
                                ' 2000.
                                If operationfee <> "" Then
                                    ' Example: operationfee "18000" with SRN_2NDASSTPER 10 and two
                                    ' second assistants gives ((18000 * 10) / 100) / 2 = 900 each.
                                    _Query = _Query + "                         SELECT nvl ( ( ( '" & operationfee & "' * NVL (SRN_2NDASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                Else
                                    ' The scheme charge for this operation, room category, Mh_code
                                    ' and ScCode; it must match at most one row.
                                    _Query = _Query + "                         SELECT nvl ( ( ( (SELECT NVL (SUROPERATIONscheme.SRN_AMOUNT, 0)"
                                    _Query = _Query + "               FROM SUROPERATIONscheme"
                                    _Query = _Query + "              WHERE     SUROPERATIONscheme.SR_CODE = '" + SurgCode.Trim + "'"
                                    _Query = _Query + "                    AND SUROPERATIONscheme.RC_CODE = '" + (RmCat.ToString.Trim) + "'"
                                    ' ScCode is joined with & while the surrounding text uses +.
                                    ' Both produce the same string here, because every operand is
                                    ' a String.
                                    _Query = _Query + "                    AND SUROPERATIONscheme.SRC_MHCODE = '" + Mh_code.Trim + "' and SUROPERATIONscheme.sc_code='" & ScCode.Trim & "')"
                                    _Query = _Query + "           * NVL (SRN_2NDASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                End If
                                ' Example: SRN_2NDASSTPER 10 over two second assistants stores 5
                                ' in SRN_OPPER.
                                _Query = _Query + "        (NVL (SRN_2NDASSTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & ") AS Percentage,"
                                ' The fixed second-assistant amount is used only when
                                ' SRN_2NDASSTPER is 0 or NULL.
                                _Query = _Query + "        (NVL (SRN_2NDASSTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & ") AS Amount,"
                                _Query = _Query + "                             'Assistant Surgeon02' AS SurgType,"
                                _Query = _Query + "                             'ASTSURG02' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode,"
                                _Query = _Query + "        0 AS InsCopayPercent,"
                                _Query = _Query + "        0 AS SchmeCopayPercent"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the second assistant's amounts
                                ' come from the query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' The second assistant's priced values come from the first row
                                    ' of the query result.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' Example: gross 2000 with SRN_DISPER 5 gives discount 100 and
                                    ' net 1900.
                                    If dr("SRN_DISPER") > 0 Then
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the second assistant is zero-priced
                                    ' and keeps the caller's identity, as in every mode.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If

                            ' Third assistant in scheme mode.
                            Case "ASTSURG03"
                                ' This is the scheme third-assistant query; its charge subquery
                                ' writes the scheme table name in capitals.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                ' Example: operationfee "24000" with SRN_3RDASSTPER 5 and one
                                ' third assistant gives 1200.
                                If operationfee <> "" Then
                                    _Query = _Query + "                         SELECT nvl ( ( ( '" & operationfee & "' * NVL (SRN_3RDASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                Else
                                    ' Unquoted Oracle identifiers are not case-sensitive, so
                                    ' SUROPERATIONSCHEME here is the same table the other scheme
                                    ' branches write as SUROPERATIONscheme.
                                    _Query = _Query + "                         SELECT nvl ( ( ( (SELECT NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0)"
                                    _Query = _Query + "               FROM SUROPERATIONSCHEME"
                                    _Query = _Query + "              WHERE     SUROPERATIONSCHEME.SR_CODE = '" + SurgCode.Trim + "'"
                                    _Query = _Query + "                    AND SUROPERATIONSCHEME.RC_CODE = '" + (RmCat.ToString.Trim) + "'"
                                    ' The charge row must match the trimmed ScCode as well as the
                                    ' operation, room category and Mh_code. If none matches, the
                                    ' outer nvl gives 0.
                                    _Query = _Query + "                    AND SUROPERATIONSCHEME.SRC_MHCODE = '" + Mh_code.Trim + "' and  SUROPERATIONSCHEME.sc_code='" & ScCode.Trim & "')"
                                    _Query = _Query + "           * NVL (SRN_3RDASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                End If
                                ' SRN_OPPER and the fixed Amount are split among the ASTSURG03
                                ' rows that are not removed.
                                _Query = _Query + "        (NVL (SRN_3RDASSTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & ") AS Percentage,"
                                ' Example: SRN_3RDASSTAMOUNT 900 over three third assistants gives
                                ' 300 each when SRN_3RDASSTPER is 0.
                                _Query = _Query + "        (NVL (SRN_3RDASSTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & ") AS Amount,"
                                _Query = _Query + "                             'Assistant Surgeon03' AS SurgType,"
                                _Query = _Query + "                             'ASTSURG03' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode,"
                                _Query = _Query + "        0 AS InsCopayPercent,"
                                _Query = _Query + "        0 AS SchmeCopayPercent"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the third assistant's amounts come
                                ' from the query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' The third assistant's scheme price is copied from the first
                                    ' result row.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' The discount applies only above 0 percent; net is gross
                                    ' minus the discount.
                                    If dr("SRN_DISPER") > 0 Then
                                        ' Example: a gross of 1200 with SRN_DISPER 25 gives a
                                        ' discount of 300 and a net of 900.
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the third assistant is zero-priced
                                    ' and keeps the caller's identity.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If

                            ' Guest surgeon in scheme mode.
                            Case "GUSTSURG"
                                ' The scheme guest query uses SRN_GUESTPER and SRN_GUESTAMOUNT and
                                ' counts only the active GUSTSURG rows.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                ' A given operationfee replaces the scheme charge. Example:
                                ' "20000" with SRN_GUESTPER 15 and one guest gives 3000.
                                If operationfee <> "" Then
                                    _Query = _Query + "                         SELECT nvl ( ( ('" & operationfee & "' * NVL (SRN_GUESTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                Else
                                    ' The scheme charge for this operation, room category, Mh_code
                                    ' and ScCode; a missing row gives a percentage gross of 0.
                                    _Query = _Query + "                         SELECT nvl ( ( ( (SELECT NVL (SUROPERATIONSCHEME.SRN_AMOUNT, 0)"
                                    _Query = _Query + "               FROM SUROPERATIONSCHEME"
                                    _Query = _Query + "              WHERE     SUROPERATIONSCHEME.SR_CODE = '" + SurgCode.Trim + "'"
                                    _Query = _Query + "                    AND SUROPERATIONSCHEME.RC_CODE = '" + (RmCat.ToString.Trim) + "'"
                                    ' The guest's scheme charge uses the same four keys as the
                                    ' other roles, so every role of one operation shares one base
                                    ' in scheme mode.
                                    _Query = _Query + "                    AND SUROPERATIONSCHEME.SRC_MHCODE = '" + Mh_code.Trim + "' and SUROPERATIONSCHEME.sc_code='" & ScCode.Trim & "')"
                                    _Query = _Query + "           * NVL (SRN_GUESTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                End If
                                ' Example: SRN_GUESTPER 15 over one guest stores 15; over two
                                ' guests it stores 7.5 each.
                                _Query = _Query + "        (NVL (SRN_GUESTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & ") AS Percentage,"
                                ' Example: SRN_GUESTPER 0 and SRN_GUESTAMOUNT 5000 with one guest
                                ' gives a gross of 5000.
                                _Query = _Query + "        (NVL (SRN_GUESTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & ") AS Amount,"
                                _Query = _Query + "                             'Guest Surgeon' AS SurgType,"
                                _Query = _Query + "                             'GUSTSURG' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode,"
                                _Query = _Query + "        0 AS InsCopayPercent,"
                                _Query = _Query + "        0 AS SchmeCopayPercent"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the guest's amounts come from the
                                ' query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' On this path the guest's scheme price and identity come from
                                    ' the query.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' Example: gross 3000 with SRN_DISPER 10 gives discount 300
                                    ' and net 2700.
                                    If dr("SRN_DISPER") > 0 Then
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the guest is zero-priced and keeps
                                    ' the caller's identity.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If
                            ' This covers a role code other than the five priced ones in scheme
                            ' mode. Such a row gets no share of the charge and zero totals, but
                            ' keeps the caller's incentive, discount percentage and tax
                            ' description.
                            Case Else
                                ' No query runs for an unrecognised role in scheme mode; the row
                                ' is built from the incoming values.
                                dr1("SurgType") = dr("SurgTypeName")
                                dr1("SurgTypeCode") = dr("SurgTypeCode")
                                dr1("do_code") = dr("SurgeonCode")
                                dr1("doc_name") = dr("doc_name")
                                dr1("specialityName") = dr("specialityName")
                                dr1("SpecialityCode") = dr("SpecialityCode")
                                dr1("Saved") = dr("Saved")
                                dr1("Removed") = dr("Removed")
                                dr1("SternalClosure") = dr("SternalClosure")
                                ' Gross and net are forced to 0, so a manual amount on an
                                ' unrecognised role does not survive repricing in scheme mode.
                                dr1("SRN_GROSS") = 0
                                dr1("SRN_OPPER") = 0
                                dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                dr1("SRN_DISCOUNT") = 0
                                dr1("SRN_NETAMOUNT") = 0
                                dr1("SRN_DISPER") = dr("SRN_DISPER")
                                dr1("TAXDESC") = dr("TAXDESC")
                                dr1("TAXCODE") = dr("TAXCODE")
                                dr1("TAXPER") = dr("TAXPER")
                                ' Tax totals go to 0 together with the amounts, while TAXDESC,
                                ' TAXCODE and TAXPER are kept.
                                dr1("TOTTAX") = 0
                                dr1("TOTTAXCH") = 0
                                dr1("TOTTAXCR") = 0
                                dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                        End Select
                    Else
                        ' Standard mode: no package and no scheme. The base is operationfee when
                        ' given, else the SUROPERATION charge.
                        Select Case dr.Item("SurgTypeCode")
                            ' Standard mode applies when both PkCode and ScCode are blank after
                            ' trimming. Roles and splits are priced exactly as in the other modes.
                            Case "CHEIFSURG"
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                ' With operationfee given, the standard charge is not looked up at
                                ' all. Example: operationfee "40000", SRN_CHIEFPER 60, one chief
                                ' surgeon gives PercentageAmount 24000 and SRN_OPPER 60.
                                If operationfee <> "" Then
                                    ' The fee text becomes the base in place of
                                    ' SUROPERATION.SRN_AMOUNT. The NVL opened here closes after
                                    ' the count, two lines further down.
                                    _Query = _Query + "                         SELECT NVL ( ( ( '" & operationfee & "' "
                                    _Query = _Query + "           * NVL (SRN_CHIEFPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                Else
                                    ' The standard charge comes from SUROPERATION, keyed by
                                    ' operation, room category and Mh_code only; no scheme code is
                                    ' involved. As a scalar subquery it must match at most one
                                    ' row. The outer NVL makes a missing charge give a percentage
                                    ' gross of 0.
                                    _Query = _Query + "                         SELECT NVL ( ( ( (SELECT NVL (SUROPERATION.SRN_AMOUNT, 0)"
                                    _Query = _Query + "               FROM SUROPERATION"
                                    _Query = _Query + "              WHERE     SUROPERATION.SR_CODE = '" + SurgCode.Trim + "'"
                                    _Query = _Query + "                    AND SUROPERATION.RC_CODE = '" + (RmCat.ToString.Trim) + "'"
                                    ' Only three keys select the standard charge, so one
                                    ' SUROPERATION row is expected per operation, room category
                                    ' and Mh_code.
                                    _Query = _Query + "                    AND SUROPERATION.SRC_MHCODE = '" & Mh_code.Trim & "')"
                                    _Query = _Query + "           * NVL (SRN_CHIEFPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                End If
                                ' Example: SRN_CHIEFPER 60 over two chief surgeons stores 30 in
                                ' SRN_OPPER.
                                _Query = _Query + "        (NVL (SRN_CHIEFPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & ") AS Percentage,"
                                ' Example: SRN_CHIEFPER 0 and SRN_CHIEFAMOUNT 10000 with two chief
                                ' surgeons give 5000 each, whatever the standard charge is.
                                _Query = _Query + "        (NVL (SRN_CHIEFAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='CHEIFSURG' and removed<>1 ")) & ") AS Amount,"
                                _Query = _Query + "                             'Chief Surgeon' AS SurgType,"
                                _Query = _Query + "                             'CHEIFSURG' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                ' Standard mode's inline view ends at SpecialityCode with no copay
                                ' columns, as in package mode.
                                _Query = _Query + "           SpecialityCode"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using


                                ' The surgeonfee row exists, so the chief surgeon's standard price
                                ' comes from the query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' A priced standard chief surgeon gets gross and SRN_OPPER
                                    ' from the query, and flags and tax fields from the incoming
                                    ' row.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' Example: gross 24000 with SRN_DISPER 5 gives discount 1200
                                    ' and net 22800.
                                    If dr("SRN_DISPER") > 0 Then
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the chief surgeon is priced at 0
                                    ' even when SUROPERATION has a charge, because that charge is
                                    ' read inside the surgeonfee query.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If
                            ' First assistant in standard mode.
                            Case "ASTSURG01"
                                ' The standard first-assistant query mirrors the standard
                                ' chief-surgeon query, using the first-assistant columns.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                ' A given operationfee replaces the standard charge. Example:
                                ' "40000" with SRN_1STASSTPER 20 and two first assistants gives
                                ' 4000 each.
                                If operationfee <> "" Then
                                    _Query = _Query + "                         SELECT NVL ( ( ( '" & operationfee & "' "
                                    _Query = _Query + "           * NVL (SRN_1STASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                Else
                                    ' The standard charge for this operation, room category and
                                    ' Mh_code. A missing row gives a percentage gross of 0.
                                    _Query = _Query + "                         SELECT NVL ( ( ( (SELECT NVL (SUROPERATION.SRN_AMOUNT, 0)"
                                    _Query = _Query + "               FROM SUROPERATION"
                                    _Query = _Query + "              WHERE     SUROPERATION.SR_CODE = '" + SurgCode.Trim + "'"
                                    _Query = _Query + "                    AND SUROPERATION.RC_CODE = '" + (RmCat.ToString.Trim) + "'"
                                    ' Example: a standard charge of 25000, SRN_1STASSTPER 20 and
                                    ' one first assistant give 5000.
                                    _Query = _Query + "                    AND SUROPERATION.SRC_MHCODE = '" & Mh_code.Trim & "')"
                                    _Query = _Query + "           * NVL (SRN_1STASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                End If
                                ' Example: SRN_1STASSTPER 0 with SRN_1STASSTAMOUNT 3000 over two
                                ' first assistants makes DECODE pick 1500 each.
                                _Query = _Query + "        (NVL (SRN_1STASSTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & ") AS Percentage,"
                                ' The fixed amount is split by the same active count as the
                                ' percentage.
                                _Query = _Query + "        (NVL (SRN_1STASSTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG01' and removed<>1 ")) & ") AS Amount,"
                                _Query = _Query + "                             'Assistant Surgeon01' AS SurgType,"
                                _Query = _Query + "                             'ASTSURG01' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the first assistant's amounts come
                                ' from the query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' The first assistant's values come from the query's first
                                    ' row.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' The discount applies only above 0 percent; net is gross
                                    ' minus the discount.
                                    If dr("SRN_DISPER") > 0 Then
                                        ' Example: a gross of 5000 with SRN_DISPER 8 gives a
                                        ' discount of 400 and a net of 4600.
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' The first assistant is zero-priced, with its identity taken
                                    ' from the caller's row.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If

                            ' Second assistant in standard mode.
                            Case "ASTSURG02"
                                ' This is the standard second-assistant query, using
                                ' SRN_2NDASSTPER and SRN_2NDASSTAMOUNT.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                ' A given operationfee replaces the standard charge. Example:
                                ' "40000" with SRN_2NDASSTPER 10 and one second assistant gives
                                ' 4000.
                                If operationfee <> "" Then
                                    _Query = _Query + "                         SELECT NVL ( ( ( '" & operationfee & "' "
                                    _Query = _Query + "           * NVL (SRN_2NDASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                Else
                                    ' The standard charge for this operation, room category and
                                    ' Mh_code; it must match at most one row.
                                    _Query = _Query + "                         SELECT NVL ( ( ( (SELECT NVL (SUROPERATION.SRN_AMOUNT, 0)"
                                    _Query = _Query + "               FROM SUROPERATION"
                                    _Query = _Query + "              WHERE     SUROPERATION.SR_CODE = '" + SurgCode.Trim + "'"
                                    _Query = _Query + "                    AND SUROPERATION.RC_CODE = '" + (RmCat.ToString.Trim) + "'"
                                    ' Example: a standard charge of 25000, SRN_2NDASSTPER 10 and
                                    ' two second assistants give 1250 each.
                                    _Query = _Query + "                    AND SUROPERATION.SRC_MHCODE = '" & Mh_code.Trim & "')"
                                    _Query = _Query + "           * NVL (SRN_2NDASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                End If
                                ' SRN_OPPER for a second assistant is SRN_2NDASSTPER divided by
                                ' the active count.
                                _Query = _Query + "        (NVL (SRN_2NDASSTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & ") AS Percentage,"
                                ' Example: SRN_2NDASSTAMOUNT 3000 with SRN_2NDASSTPER 0 and one
                                ' assistant gives 3000.
                                _Query = _Query + "        (NVL (SRN_2NDASSTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG02' and removed<>1 ")) & ") AS Amount,"
                                _Query = _Query + "                             'Assistant Surgeon02' AS SurgType,"
                                _Query = _Query + "                             'ASTSURG02' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the second assistant's amounts
                                ' come from the query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' The second assistant's values come from the query's first
                                    ' row.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' Example: gross 4000 with SRN_DISPER 10 gives discount 400
                                    ' and net 3600.
                                    If dr("SRN_DISPER") > 0 Then
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the second assistant is zero-priced.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If

                            ' Third assistant in standard mode.
                            Case "ASTSURG03"
                                ' This is the standard third-assistant query, using SRN_3RDASSTPER
                                ' and SRN_3RDASSTAMOUNT.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                ' A given operationfee replaces the standard charge. Example:
                                ' "40000" with SRN_3RDASSTPER 5 and two third assistants gives
                                ' 1000 each.
                                If operationfee <> "" Then
                                    _Query = _Query + "                         SELECT NVL ( ( ( '" & operationfee & "' "
                                    _Query = _Query + "           * NVL (SRN_3RDASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                Else
                                    ' The standard charge for this operation, room category and
                                    ' Mh_code; a missing row gives a percentage gross of 0.
                                    _Query = _Query + "                         SELECT NVL ( ( ( (SELECT NVL (SUROPERATION.SRN_AMOUNT, 0)"
                                    _Query = _Query + "               FROM SUROPERATION"
                                    _Query = _Query + "              WHERE     SUROPERATION.SR_CODE = '" + SurgCode.Trim + "'"
                                    _Query = _Query + "                    AND SUROPERATION.RC_CODE = '" + (RmCat.ToString.Trim) + "'"
                                    ' Example: a standard charge of 40000, SRN_3RDASSTPER 5 and
                                    ' one third assistant give 2000.
                                    _Query = _Query + "                    AND SUROPERATION.SRC_MHCODE = '" & Mh_code.Trim & "')"
                                    _Query = _Query + "           * NVL (SRN_3RDASSTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                End If
                                ' Example: SRN_3RDASSTPER 6 over three third assistants stores 2
                                ' in SRN_OPPER.
                                _Query = _Query + "        (NVL (SRN_3RDASSTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & ") AS Percentage,"
                                ' The fixed third-assistant amount is divided by the same count as
                                ' the percentage.
                                _Query = _Query + "        (NVL (SRN_3RDASSTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='ASTSURG03' and removed<>1 ")) & ") AS Amount,"
                                _Query = _Query + "                             'Assistant Surgeon03' AS SurgType,"
                                _Query = _Query + "                             'ASTSURG03' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the third assistant's amounts come
                                ' from the query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' The third assistant's values come from the query's first
                                    ' row.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' The discount applies only above 0 percent; net is gross
                                    ' minus the discount.
                                    If dr("SRN_DISPER") > 0 Then
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        ' Example: for a gross of 2000 with SRN_DISPER 10, the
                                        ' line above stores a net of 1800 and this line stores a
                                        ' discount of 200.
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the third assistant is zero-priced.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If

                            ' Guest surgeon in standard mode.
                            Case "GUSTSURG"
                                ' This is the standard guest query, using SRN_GUESTPER and
                                ' SRN_GUESTAMOUNT.
                                _Query = " SELECT Percentage SRN_OPPER, "
                                _Query = _Query + "       DECODE (NVL (Percentage, 0), 0, Amount, PercentageAmount) SRN_GROSS, "
                                _Query = _Query + "       SurgType, "
                                _Query = _Query + "       SurgTypeCode, "
                                _Query = _Query + "       doc_name, "
                                _Query = _Query + "       specialityName, "
                                _Query = _Query + "       SpecialityCode, "
                                _Query = _Query + "       0 InsCopayPercent, "
                                _Query = _Query + "       0 AS SchmeCopayPercent, "
                                _Query = _Query + "       'N' AS insured, "
                                _Query = _Query + "       0 Saved, "
                                _Query = _Query + "       0 Removed, "
                                _Query = _Query + "       0 SRN_INCENTPER, "
                                _Query = _Query + "       0 SRN_DISCOUNT, "
                                _Query = _Query + "       0 SRN_DISPER ,'' SternalClosure,do_code"
                                _Query = _Query + "  FROM ( "
                                ' A given operationfee replaces the standard charge. Example:
                                ' "40000" with SRN_GUESTPER 15 and one guest gives 6000.
                                If operationfee <> "" Then
                                    _Query = _Query + "                         SELECT NVL ( ( ( '" & operationfee & "' "
                                    _Query = _Query + "           * NVL (SRN_GUESTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                Else
                                    ' The standard charge for this operation, room category and
                                    ' Mh_code; it must match at most one row.
                                    _Query = _Query + "                         SELECT NVL ( ( ( (SELECT NVL (SUROPERATION.SRN_AMOUNT, 0)"
                                    _Query = _Query + "               FROM SUROPERATION"
                                    _Query = _Query + "              WHERE     SUROPERATION.SR_CODE = '" + SurgCode.Trim + "'"
                                    _Query = _Query + "                    AND SUROPERATION.RC_CODE = '" + (RmCat.ToString.Trim) + "'"
                                    ' Example: a standard charge of 40000, SRN_GUESTPER 15 and two
                                    ' guests give 3000 each.
                                    _Query = _Query + "                    AND SUROPERATION.SRC_MHCODE = '" & Mh_code.Trim & "')"
                                    _Query = _Query + "           * NVL (SRN_GUESTPER, 0))"
                                    _Query = _Query + "         / 100)/ " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & "" & ",0)"
                                    _Query = _Query + "           AS PercentageAmount,"
                                End If
                                ' Example: SRN_GUESTPER 15 over two guests stores 7.5 in
                                ' SRN_OPPER.
                                _Query = _Query + "        (NVL (SRN_GUESTPER, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & ") AS Percentage,"
                                ' The fixed guest amount is split by the same count and used only
                                ' when SRN_GUESTPER is 0.
                                _Query = _Query + "        (NVL (SRN_GUESTAMOUNT, 0) / " & Linq.Enumerable.Count(_dtSurgen.Select("SurgTypeCode='GUSTSURG' and removed<>1 ")) & ") AS Amount,"
                                _Query = _Query + "                             'Guest Surgeon' AS SurgType,"
                                _Query = _Query + "                             'GUSTSURG' AS SurgTypeCode,"
                                _Query = _Query + "                             '" & _SurgeonCode & "' do_code,"
                                _Query = _Query + "        (SELECT doc_name"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           doc_name,"
                                _Query = _Query + "        (SELECT SPC_DESC"
                                _Query = _Query + "           FROM speciality, doctor"
                                _Query = _Query + "          WHERE speciality.SP_CODE = DOCTOR.SP_CODE AND DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           specialityName,"
                                _Query = _Query + "        (SELECT DOCTOR.SP_CODE"
                                _Query = _Query + "           FROM doctor"
                                _Query = _Query + "          WHERE DOCTOR.DO_CODE = '" & _SurgeonCode & "')"
                                _Query = _Query + "           SpecialityCode"
                                _Query = _Query + "   FROM surgeonfee"
                                _Query = _Query + "  WHERE     SURGEONFEE.SR_CODE = '" + SurgCode.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.SRC_MHCODE = '" + Mh_code.Trim + "'"
                                _Query = _Query + "        AND SURGEONFEE.RC_CODE = '" + RmCat.ToString.Trim + "')"

                                _OleDbCommand.CommandText = _Query
                                Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                                    _DataTable.Load(_OleDbDataReader)
                                End Using

                                ' The surgeonfee row exists, so the guest's amounts come from the
                                ' query.
                                If _DataTable.Rows.Count > 0 Then
                                    ' The guest's values come from the query's first row.
                                    dr1("SurgType") = _DataTable.Rows(0).Item("SurgType")
                                    dr1("SurgTypeCode") = _DataTable.Rows(0).Item("SurgTypeCode")
                                    dr1("do_code") = _DataTable.Rows(0).Item("do_code")
                                    dr1("doc_name") = _DataTable.Rows(0).Item("doc_name")
                                    dr1("specialityName") = _DataTable.Rows(0).Item("specialityName")
                                    dr1("SpecialityCode") = _DataTable.Rows(0).Item("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    dr1("SRN_OPPER") = _DataTable.Rows(0).Item("SRN_OPPER")
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    ' Example: gross 6000 with SRN_DISPER 10 gives discount 600
                                    ' and net 5400.
                                    If dr("SRN_DISPER") > 0 Then
                                        dr1("SRN_NETAMOUNT") = CDbl(_DataTable.Rows(0).Item("SRN_GROSS")) - ((CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100)
                                        dr1("SRN_DISCOUNT") = (CDbl(dr("SRN_DISPER")) * _DataTable.Rows(0).Item("SRN_GROSS")) / 100
                                    Else
                                        dr1("SRN_DISCOUNT") = 0
                                        dr1("SRN_NETAMOUNT") = _DataTable.Rows(0).Item("SRN_GROSS")
                                    End If
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = dr("TOTTAX")
                                    dr1("TOTTAXCH") = dr("TOTTAXCH")
                                    dr1("TOTTAXCR") = dr("TOTTAXCR")
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                Else
                                    ' With no surgeonfee row, the guest is zero-priced.
                                    dr1("SurgType") = dr("SurgTypeName")
                                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                                    dr1("do_code") = dr("SurgeonCode")
                                    dr1("doc_name") = dr("doc_name")
                                    dr1("specialityName") = dr("specialityName")
                                    dr1("SpecialityCode") = dr("SpecialityCode")
                                    dr1("Saved") = dr("Saved")
                                    dr1("Removed") = dr("Removed")
                                    dr1("SternalClosure") = dr("SternalClosure")
                                    dr1("SRN_GROSS") = 0
                                    dr1("SRN_OPPER") = 0
                                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                    dr1("SRN_DISCOUNT") = 0
                                    dr1("SRN_NETAMOUNT") = 0
                                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                                    dr1("TAXDESC") = dr("TAXDESC")
                                    dr1("TAXCODE") = dr("TAXCODE")
                                    dr1("TAXPER") = dr("TAXPER")
                                    dr1("TOTTAX") = 0
                                    dr1("TOTTAXCH") = 0
                                    dr1("TOTTAXCR") = 0
                                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                                End If
                            ' This covers a role code other than the five priced ones in standard
                            ' mode. It is treated the same as in scheme mode: zero amounts, with
                            ' the identity and tax description kept.
                            Case Else
                                dr1("SurgType") = dr("SurgTypeName")
                                dr1("SurgTypeCode") = dr("SurgTypeCode")
                                dr1("do_code") = dr("SurgeonCode")
                                dr1("doc_name") = dr("doc_name")
                                dr1("specialityName") = dr("specialityName")
                                dr1("SpecialityCode") = dr("SpecialityCode")
                                dr1("Saved") = dr("Saved")
                                dr1("Removed") = dr("Removed")
                                dr1("SternalClosure") = dr("SternalClosure")
                                ' Gross and net go to 0, so in standard mode an unrecognised role
                                ' never keeps an earlier amount.
                                dr1("SRN_GROSS") = 0
                                dr1("SRN_OPPER") = 0
                                dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                                dr1("SRN_DISCOUNT") = 0
                                dr1("SRN_NETAMOUNT") = 0
                                dr1("SRN_DISPER") = dr("SRN_DISPER")
                                dr1("TAXDESC") = dr("TAXDESC")
                                dr1("TAXCODE") = dr("TAXCODE")
                                dr1("TAXPER") = dr("TAXPER")
                                dr1("TOTTAX") = 0
                                dr1("TOTTAXCH") = 0
                                dr1("TOTTAXCR") = 0
                                dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                        End Select
                    End If
                Else
                    ' This handles a removed surgeon. The row is still emitted, so the output
                    ' stays aligned one-to-one with _dtSurgen, but it carries no charge, no
                    ' discount and no tax totals.
                    dr1("SurgType") = dr("SurgTypeName")
                    ' A removed surgeon's identity comes from the caller's row, because no query
                    ' is run for this row.
                    dr1("SurgTypeCode") = dr("SurgTypeCode")
                    dr1("do_code") = dr("SurgeonCode")
                    dr1("doc_name") = dr("doc_name")
                    dr1("specialityName") = dr("specialityName")
                    dr1("SpecialityCode") = dr("SpecialityCode")
                    dr1("Saved") = dr("Saved")
                    dr1("Removed") = dr("Removed")
                    dr1("SternalClosure") = dr("SternalClosure")
                    ' Example: of three chief rows, one has Removed 1. The other two each get half
                    ' of SRN_CHIEFPER, and this row shows a gross of 0.
                    dr1("SRN_GROSS") = 0
                    dr1("SRN_OPPER") = 0
                    dr1("SRN_INCENTPER") = dr("SRN_INCENTPER")
                    dr1("SRN_DISCOUNT") = 0
                    dr1("SRN_NETAMOUNT") = 0
                    dr1("SRN_DISPER") = dr("SRN_DISPER")
                    dr1("TAXDESC") = dr("TAXDESC")
                    dr1("TAXCODE") = dr("TAXCODE")
                    dr1("TAXPER") = dr("TAXPER")
                    ' Tax totals are 0 for a removed surgeon, so the row adds no tax.
                    dr1("TOTTAX") = 0
                    dr1("TOTTAXCH") = 0
                    dr1("TOTTAXCR") = 0
                    dr1("SRN_TAXSPLITPER") = dr("SRN_TAXSPLITPER")
                End If
                ' Every branch reaches this line, so each input row yields exactly one output row.
                _DataTableNew.Rows.Add(dr1)
                ' This marks the added row as Unchanged. The returned table then reports no
                ' pending additions to code that looks at RowState or GetChanges.
                _DataTableNew.AcceptChanges()
            Next
            ' The connection is closed before returning. The Finally block closes it again, which
            ' is allowed on a closed connection.
            _OleDbConnection.Close()
            ' On success the connection has already been closed, and the table is returned before
            ' the Finally block runs its Dispose calls.
            Return _DataTableNew
        Catch ex As Exception
            ' This logging reads HttpContext.Current.Request. The method must therefore run inside
            ' an ASP.NET request. Outside one, HttpContext.Current is Nothing, and the exception
            ' thrown here escapes the Catch instead of the method returning Nothing.
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any failure, whether a database error, a bad operationfee or a conversion error,
            ' discards all rows built so far.
            Return Nothing
        Finally
            ' This runs on both the success and failure paths, so the connection and the command
            ' are released either way.
            _OleDbConnection.Close()
            ' The command is disposed before the connection it is bound to.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
            ' _AppSettings is cleared only here, after the Catch has used it for logging.
            _AppSettings = Nothing
            ' DataTable.Dispose, inherited from MarshalByValueComponent, does not clear rows or
            ' columns, so the caller still receives the returned data.
            _DataTableNew.Dispose()
            _DataTable.Dispose()
            ' The caller's input table is disposed as well. Its rows remain in place, but any
            ' handler of its Disposed event is notified here.
            _dtSurgen.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' SQL literal. Nothing is
    ''' returned as Nothing; an empty string stays empty.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As String) As String
        ' Replace is never called on a Nothing value; the Nothing is passed back to the caller,
        ' whose .Trim then throws inside the Try.
        If value Is Nothing Then Return Nothing
        ' Example: a code 12'A becomes 12''A, which Oracle reads inside '...' as the original
        ' 12'A.
        Return value.Replace("'", "''")
    End Function
End Class
