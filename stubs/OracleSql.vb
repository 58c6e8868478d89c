' Stands in for: the Oracle server's SQL dialect. Used by the System.Data.OleDb and
' System.Data.OracleClient stand-ins in this folder: it turns the Oracle SQL the code sends into
' what PostgreSQL 15 with orafce (search_path "$user", public, oracle) takes, and no more:
' ? and :name binds, bare SYSDATE, seq.NEXTVAL/CURRVAL, '' as NULL, (+) outer joins, ROWNUM,
' MINUS, [DECLARE locals] BEGIN proc(...); [COMMIT;] END;, double-quoted upper-case names, and the other forms Oracle takes
' and PostgreSQL refuses that the rules of Simple, BlankPadded, UpdateSetTargets and RewriteBlock
' name, each with its reason. String literals (but for the trailing blanks BlankPadded drops) and
' comments are left as they are. What it can't translate raises NotSupportedException.
Imports System.Text

Namespace Global.OracleStandIn

    Friend Enum BindStyle
        Positional  ' OleDb: ?
        Named       ' OracleClient: :name
    End Enum

    ''' <summary>One statement to send: text with $1..$n; Slots(k - 1) is the bind slot that $k takes.</summary>
    Friend NotInheritable Class PgStatement
        Public Sql As String
        Public ReadOnly Slots As New List(Of Integer)
        ''' <summary>Set for a procedure call: Sql is name(args), to be sent after CALL or SELECT.</summary>
        Public ProcName As String
    End Class

    Friend NotInheritable Class PgTranslation
        Public ReadOnly Statements As New List(Of PgStatement)
        ''' <summary>Named style: the name of each slot; positional style: empty.</summary>
        Public ReadOnly BindNames As New List(Of String)
        Public BindCount As Integer
        ''' <summary>A PL/SQL block (BEGIN ... END;): ExecuteNonQuery reports it as one row, as the code counts on.</summary>
        Public IsBlock As Boolean
    End Class

    Friend Enum TK
        Space   ' white space and comments
        Str
        QIdent
        Word
        Num
        Bind
        Op
        Group   ' ( ... ), content in Items
        Outer   ' (+)
    End Enum

    Friend NotInheritable Class Tok
        Public Kind As TK
        Public Text As String
        Public Slot As Integer = -1
        Public Items As List(Of Tok)
        Public Sub New(kind As TK, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub
        Public Function IsWord(ParamArray words() As String) As Boolean
            If Kind <> TK.Word Then Return False
            For Each w In words
                If String.Equals(Text, w, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function
        Public Function IsOp(op As String) As Boolean
            Return Kind = TK.Op AndAlso Text = op
        End Function
    End Class

    Friend Module OracleSql

        Private ReadOnly NotColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "AND", "OR", "NOT", "NULL", "IS", "IN", "LIKE", "BETWEEN", "CASE", "WHEN", "THEN", "ELSE", "END",
            "EXISTS", "ESCAPE", "SELECT", "FROM", "WHERE", "AS", "DISTINCT", "ALL", "ANY", "SOME", "PRIOR"}
        Private ReadOnly Aggregates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "COUNT", "SUM", "MIN", "MAX", "AVG", "LISTAGG", "WM_CONCAT", "STDDEV", "VARIANCE", "XMLAGG"}

        ''' <summary>Set by the command around Translate: whether a table has a column (the catalog),
        ''' for a (+) on a column without its table name.</summary>
        <ThreadStatic> Friend HasColumn As Func(Of String, String, Boolean)

        Public Function Translate(sql As String, style As BindStyle) As PgTranslation
            Dim tr As New PgTranslation()
            Dim top = Parse(sql, style, tr)
            Simple(top)
            BlankPadded(top)
            UpdateSetTargets(top)
            Dim aliasNo = 0
            Rewrite(top, aliasNo)
            If HasOuter(top) Then Throw New NotSupportedException("(+) outside the WHERE clause of a SELECT with a FROM list")
            Dim first = NextSig(top, -1)
            Dim locals As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If first >= 0 AndAlso top(first).IsWord("DECLARE") Then first = DeclaredLocals(top, first, locals)   ' the block's locals, not read after it: passed to procedures (FAInterfaceDAL's ErrorMessage) or assigned (v := f(..))
            If first >= 0 AndAlso top(first).IsWord("BEGIN") Then
                SplitBlock(top, first, tr, locals)
                tr.IsBlock = True
            Else
                Dim st As New PgStatement()
                st.Sql = Render(top, st, True)
                st.Slots.Clear()
                For k = 0 To tr.BindCount - 1 : st.Slots.Add(k) : Next
                tr.Statements.Add(st)
            End If
            Return tr
        End Function

        ' ---------------------------------------------------------------- tokens

        Private Function Parse(sql As String, style As BindStyle, tr As PgTranslation) As List(Of Tok)
            Dim stack As New Stack(Of List(Of Tok))
            Dim cur As New List(Of Tok)
            Dim n = sql.Length, i = 0
            While i < n
                Dim c = sql(i), j = i + 1
                If Char.IsWhiteSpace(c) Then
                    While j < n AndAlso Char.IsWhiteSpace(sql(j)) : j += 1 : End While
                    cur.Add(New Tok(TK.Space, sql.Substring(i, j - i)))
                ElseIf c = "-"c AndAlso j < n AndAlso sql(j) = "-"c Then
                    While j < n AndAlso sql(j) <> vbLf(0) : j += 1 : End While
                    cur.Add(New Tok(TK.Space, sql.Substring(i, j - i)))
                ElseIf c = "/"c AndAlso j < n AndAlso sql(j) = "*"c Then
                    j = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    If j < 0 Then Throw New NotSupportedException("unterminated comment")
                    j += 2
                    cur.Add(New Tok(TK.Space, sql.Substring(i, j - i)))
                ElseIf c = "'"c OrElse c = """"c Then
                    Do
                        If j >= n Then Throw New NotSupportedException("unterminated quote")
                        If sql(j) = c Then
                            If j + 1 < n AndAlso sql(j + 1) = c Then j += 2 Else Exit Do
                        Else
                            j += 1
                        End If
                    Loop
                    j += 1
                    cur.Add(New Tok(If(c = "'"c, TK.Str, TK.QIdent), sql.Substring(i, j - i)))
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    While j < n AndAlso IsNameChar(sql(j)) : j += 1 : End While
                    cur.Add(New Tok(TK.Word, sql.Substring(i, j - i)))
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(sql(j))) Then
                    While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : End While
                    If j < n AndAlso (sql(j) = "e"c OrElse sql(j) = "E"c) AndAlso j + 1 < n AndAlso
                        (Char.IsDigit(sql(j + 1)) OrElse ((sql(j + 1) = "+"c OrElse sql(j + 1) = "-"c) AndAlso j + 2 < n AndAlso Char.IsDigit(sql(j + 2)))) Then
                        j += 2
                        While j < n AndAlso Char.IsDigit(sql(j)) : j += 1 : End While
                    End If
                    cur.Add(New Tok(TK.Num, sql.Substring(i, j - i)))
                ElseIf c = "?"c AndAlso style = BindStyle.Positional Then
                    cur.Add(New Tok(TK.Bind, "?") With {.Slot = tr.BindCount})
                    tr.BindCount += 1
                ElseIf c = ":"c AndAlso style = BindStyle.Named AndAlso j < n AndAlso IsNameChar(sql(j)) AndAlso (i = 0 OrElse sql(i - 1) <> ":"c) Then
                    While j < n AndAlso IsNameChar(sql(j)) : j += 1 : End While
                    Dim name = sql.Substring(i + 1, j - i - 1)
                    Dim slot = tr.BindNames.FindIndex(Function(x) String.Equals(x, name, StringComparison.OrdinalIgnoreCase))
                    If slot < 0 Then
                        slot = tr.BindNames.Count
                        tr.BindNames.Add(name)
                        tr.BindCount += 1
                    End If
                    cur.Add(New Tok(TK.Bind, ":" & name) With {.Slot = slot})
                ElseIf c = "("c Then
                    Dim k = j
                    While k < n AndAlso Char.IsWhiteSpace(sql(k)) : k += 1 : End While
                    If k < n AndAlso sql(k) = "+"c Then
                        k += 1
                        While k < n AndAlso Char.IsWhiteSpace(sql(k)) : k += 1 : End While
                    Else
                        k = -1
                    End If
                    If k > 0 AndAlso k < n AndAlso sql(k) = ")"c Then
                        cur.Add(New Tok(TK.Outer, "(+)"))
                        j = k + 1
                    Else
                        Dim g As New Tok(TK.Group, "") With {.Items = New List(Of Tok)}
                        cur.Add(g)
                        stack.Push(cur)
                        cur = g.Items
                    End If
                ElseIf c = ")"c Then
                    If stack.Count = 0 Then Throw New NotSupportedException("unbalanced )")
                    cur = stack.Pop()
                Else
                    Dim k = j
                    While (c = "<"c OrElse c = ">"c) AndAlso k < n AndAlso Char.IsWhiteSpace(sql(k)) : k += 1 : End While
                    If k > j AndAlso k < n AndAlso sql(k) = "="c Then
                        ' Oracle takes blanks inside <= and >= (FAInterfaceDAL.GetCautionDepositConsolidated: "ARD_DATE > =TO_DATE(...)"), PostgreSQL does not
                        j = k + 1
                        cur.Add(New Tok(TK.Op, c & "="))
                    Else
                        Dim two = If(j < n, sql.Substring(i, 2), "")
                        If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "||" OrElse
                            two = ":=" OrElse two = "::" OrElse two = "=>" Then j += 1
                        cur.Add(New Tok(TK.Op, sql.Substring(i, j - i)))
                    End If
                End If
                i = j
            End While
            If stack.Count > 0 Then Throw New NotSupportedException("unbalanced (")
            Return cur
        End Function

        Private Function IsNameChar(c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "#"c
        End Function

        ''' <summary>Writes the tokens out; binds become $k numbered for statement st (fixed: $slot+1).</summary>
        Private Function Render(list As List(Of Tok), st As PgStatement, fixedSlots As Boolean) As String
            Dim sb As New StringBuilder()
            RenderTo(sb, list, st, fixedSlots)
            Return sb.ToString()
        End Function

        Private Sub RenderTo(sb As StringBuilder, list As List(Of Tok), st As PgStatement, fixedSlots As Boolean)
            For i = 0 To list.Count - 1
                Dim t = list(i)
                If i > 0 AndAlso ((list(i - 1).Kind = TK.Bind AndAlso (t.Kind = TK.Word OrElse t.Kind = TK.Num)) OrElse (list(i - 1).Kind = TK.Num AndAlso t.Kind = TK.Word)) Then sb.Append(" ")   ' ?AND -> $1 AND, 42WHERE -> 42 WHERE
                Select Case t.Kind
                    Case TK.Group
                        sb.Append("(")
                        RenderTo(sb, t.Items, st, fixedSlots)
                        sb.Append(")")
                    Case TK.Bind
                        If fixedSlots Then
                            sb.Append("$").Append(t.Slot + 1)
                            If Not st.Slots.Contains(t.Slot) Then st.Slots.Add(t.Slot)
                        Else
                            Dim k = st.Slots.IndexOf(t.Slot)
                            If k < 0 Then
                                st.Slots.Add(t.Slot)
                                k = st.Slots.Count - 1
                            End If
                            sb.Append("$").Append(k + 1)
                        End If
                    Case Else
                        sb.Append(t.Text)
                End Select
            Next
        End Sub

        Private Function NextSig(list As List(Of Tok), i As Integer) As Integer
            For k = i + 1 To list.Count - 1
                If list(k).Kind <> TK.Space Then Return k
            Next
            Return -1
        End Function

        Private Function PrevSig(list As List(Of Tok), i As Integer) As Integer
            For k = i - 1 To 0 Step -1
                If list(k).Kind <> TK.Space Then Return k
            Next
            Return -1
        End Function

        Private Function HasOuter(list As List(Of Tok)) As Boolean
            For Each t In list
                If t.Kind = TK.Outer Then Return True
                If t.Kind = TK.Group AndAlso HasOuter(t.Items) Then Return True
            Next
            Return False
        End Function

        Private Function Trimmed(list As IEnumerable(Of Tok)) As List(Of Tok)
            Dim r As New List(Of Tok)(list)
            While r.Count > 0 AndAlso r(0).Kind = TK.Space : r.RemoveAt(0) : End While
            While r.Count > 0 AndAlso r(r.Count - 1).Kind = TK.Space : r.RemoveAt(r.Count - 1) : End While
            Return r
        End Function

        Private Function Sp(text As String) As Tok
            Return New Tok(TK.Space, text)
        End Function

        ' ---------------------------------------------------------------- token-level rules

        Private Sub Simple(list As List(Of Tok))
            Dim i = 0
            While i < list.Count
                Dim t = list(i)
                Select Case t.Kind
                    Case TK.Group
                        Simple(t.Items)
                    Case TK.Op
                        ' Oracle divides two whole-number literals exactly (5/9 is 0.55..); PostgreSQL's integer division gives 0
                        Dim p = PrevSig(list, i), nx = NextSig(list, i)
                        If t.Text = "/" AndAlso p >= 0 AndAlso nx >= 0 AndAlso list(p).Kind = TK.Num AndAlso list(nx).Kind = TK.Num AndAlso
                            list(p).Text.All(Function(ch) Char.IsDigit(ch)) AndAlso list(nx).Text.All(Function(ch) Char.IsDigit(ch)) Then list(nx).Text &= ".0"
                    Case TK.QIdent
                        ' Oracle folds unquoted names to upper case, PostgreSQL to lower case.
                        Dim inner = t.Text.Substring(1, t.Text.Length - 2)
                        If inner.Length > 0 AndAlso inner = inner.ToUpperInvariant() AndAlso Char.IsLetter(inner(0)) AndAlso
                            inner.All(Function(ch) IsNameChar(ch)) Then t.Text = """" & inner.ToLowerInvariant() & """"
                    Case TK.Str
                        ' Oracle stores '' as NULL; next to || it stays '' (Oracle's || skips NULLs).
                        Dim p = PrevSig(list, i), nx = NextSig(list, i)
                        If t.Text = "''" AndAlso Not (i > 0 AndAlso list(i - 1).IsWord("N")) AndAlso
                            Not (p >= 0 AndAlso list(p).IsOp("||")) AndAlso Not (nx >= 0 AndAlso list(nx).IsOp("||")) Then
                            t.Kind = TK.Word
                            t.Text = " NULL "   ' spaced: the literal may touch a word (else'')
                        End If
                    Case TK.Word
                        Dim p = PrevSig(list, i), nx = NextSig(list, i)
                        If t.IsWord("MINUS") Then
                            t.Text = "EXCEPT"
                        ElseIf t.IsWord("IDENTITY") AndAlso i >= 2 AndAlso list(i - 1).IsOp("@") AndAlso list(i - 2).IsOp("@") Then
                            ' @@IDENTITY (HospitalGroupDAL: "select @@IDENTITY as LastID"): the last key this session generated
                            list.RemoveRange(i - 2, 2)
                            i -= 2
                            t.Text = "lastval()"
                        ElseIf t.IsWord("DELETE") AndAlso (p < 0 OrElse list(p).IsOp(";")) AndAlso nx >= 0 AndAlso
                            (list(nx).Kind = TK.Word OrElse list(nx).Kind = TK.QIdent) AndAlso Not list(nx).IsWord("FROM") Then
                            t.Text = "DELETE FROM"   ' Oracle takes DELETE t WHERE .. without FROM, PostgreSQL does not
                        ElseIf t.Text.Contains("#"c) Then
                            t.Text = """" & t.Text.ToLowerInvariant() & """" & If(i + 1 < list.Count AndAlso list(i + 1).Kind = TK.QIdent, " ", "")   ' Oracle takes # in a bare name (alias Patient#), PostgreSQL only quoted; a quoted alias touching it (Bill#"Bill#") is kept apart
                        ElseIf t.IsWord("CTID") Then
                            t.Text = """CTID"""   ' a column name in Oracle (CERTIFICATES.CTID), a system column in PostgreSQL: the table has "CTID"
                        ElseIf t.IsWord("ROWID") Then
                            t.Text = "ctid"   ' Oracle's row address (FAInterfaceDAL.GetIPCashConsolidated: one detail row per refund by MIN(ROWID)), PostgreSQL's ctid
                        ElseIf t.IsWord("NULL") AndAlso nx >= 0 AndAlso list(nx).IsWord("INSTRUMENTDATE", "ADMITDATE", "DISCHARGEDATE", "ITD_EXPDATE") Then
                            ' Oracle types a NULL column by the UNION's other branches; PostgreSQL types it text in a subquery or
                            ' before a typed branch (FAInterfaceDAL's INSTRUMENTDATE, InsuranceDAL's ADMITDATE and DISCHARGEDATE, IpDischargeBillDAL.DischargeBillForDetailPrint's ITD_EXPDATE, dates in every branch)
                            t.Text = "NULL::timestamp"
                        ElseIf t.IsWord("PRIMARY") AndAlso Not (nx >= 0 AndAlso list(nx).IsWord("KEY")) Then
                            t.Text = """primary"""   ' a column name in Oracle, a reserved word in PostgreSQL
                        ElseIf t.IsWord("NUMBER") Then
                            t.Text = "numeric"   ' Oracle's NUMBER[(p[,s])] type (a reserved word there, never a name)
                        ElseIf t.IsWord("VARCHAR2") Then
                            t.Text = "varchar"   ' orafce's varchar2 type, which Npgsql cannot read (ALTER TABLE .. ADD (c varchar2(50)))
                        ElseIf t.IsWord("XMLELEMENT") AndAlso nx >= 0 AndAlso list(nx).Kind = TK.Group Then
                            list(nx).Items.InsertRange(0, {New Tok(TK.Word, "NAME"), Sp(" ")})   ' XMLELEMENT(e, ..): PostgreSQL wants NAME before the element's name
                        ElseIf t.IsWord("EXTRACT", "GETCLOBVAL") AndAlso p >= 0 AndAlso list(p).IsOp(".") AndAlso PrevSig(list, p) >= 0 AndAlso
                            list(PrevSig(list, p)).Kind = TK.Group AndAlso nx >= 0 AndAlso list(nx).Kind = TK.Group Then
                            ' XMLType methods x.EXTRACT(path), x.GETCLOBVAL() -> xmltype_extract(x, path), xmltype_getclobval(x) (functions/xmltype.sql)
                            Dim start = PrevSig(list, p), f = PrevSig(list, start)
                            If f >= 0 AndAlso list(f).Kind = TK.Word Then start = f   ' XMLAGG(..).EXTRACT: the call is the object
                            Simple(list(nx).Items)
                            Dim args As New List(Of Tok)(list.GetRange(start, p - start))
                            If list(nx).Items.Any(Function(x) x.Kind <> TK.Space) Then args.Add(New Tok(TK.Op, ",")) : args.AddRange(list(nx).Items)
                            list.RemoveRange(start, nx - start + 1)
                            list.InsertRange(start, {New Tok(TK.Word, "xmltype_" & t.Text.ToLowerInvariant()), New Tok(TK.Group, "") With {.Items = args}})
                            i = start + 1
                        ElseIf t.IsWord("ADD") AndAlso nx >= 0 AndAlso list(nx).Kind = TK.Group AndAlso list(NextSig(list, -1)).IsWord("ALTER") Then
                            ' ALTER TABLE t ADD (c type[, c2 type2]) -> ADD c type[, ADD c2 type2]: PostgreSQL takes no parentheses
                            Dim cols As New List(Of Tok) From {Sp(" ")}
                            For Each it In list(nx).Items
                                cols.Add(it)
                                If it.IsOp(",") Then cols.Add(Sp(" ADD "))
                            Next
                            list.RemoveAt(nx)
                            list.InsertRange(nx, cols)
                        ElseIf t.IsWord("SYSDATE", "SYSTIMESTAMP") AndAlso Not (p >= 0 AndAlso (list(p).IsOp(".") OrElse list(p).IsWord("AS"))) AndAlso
                            Not (nx >= 0 AndAlso (list(nx).Kind = TK.Group OrElse list(nx).IsOp("."))) Then
                            ' SYSDATE: the server's local time to the second; orafce's sysdate() is in GMT. SYSTIMESTAMP: Oracle's
                            ' TIMESTAMP WITH TIME ZONE, less a DATE an interval that EXTRACT(DAY/HOUR/MINUTE FROM ..) reads (LabResultDAL.NormalValueResultAndMethods.vb:71)
                            t.Text = If(t.IsWord("SYSDATE"), "LOCALTIMESTAMP(0)", "CURRENT_TIMESTAMP")
                        ElseIf p >= 0 AndAlso list(p).IsWord("SELECT") AndAlso Not NotColumns.Contains(t.Text) AndAlso
                            Not t.IsWord("SYSTIMESTAMP", "USER", "UID", "ROWNUM", "LEVEL", "DUMMY", "CURRENT_DATE", "CURRENT_TIMESTAMP", "LOCALTIMESTAMP") AndAlso
                            FromDualAfter(list, nx) Then
                            t.Text &= "()"   ' Oracle calls a function without arguments without (): SELECT f [alias] [, ...] FROM DUAL
                        ElseIf t.IsWord("YEAR", "MONTH", "DAY", "HOUR", "MINUTE", "SECOND") AndAlso p >= 0 AndAlso
                            (list(p).Kind = TK.Group OrElse list(p).Kind = TK.QIdent OrElse list(p).Kind = TK.Num OrElse
                             (list(p).Kind = TK.Word AndAlso Not NotColumns.Contains(list(p).Text) AndAlso Not list(p).IsWord("TO", "BY", "ON", "INTERVAL"))) AndAlso
                            (nx < 0 OrElse list(nx).IsOp(",") OrElse list(nx).IsWord("FROM")) Then
                            t.Text = "AS " & t.Text   ' a bare column alias (substr(..)year): PostgreSQL needs AS before these keywords
                        ElseIf t.IsWord("WITHIN") AndAlso p >= 0 AndAlso list(p).Kind = TK.Group AndAlso nx >= 0 AndAlso list(nx).IsWord("GROUP") AndAlso
                            NextSig(list, nx) >= 0 AndAlso list(NextSig(list, nx)).Kind = TK.Group AndAlso PrevSig(list, p) >= 0 AndAlso list(PrevSig(list, p)).IsWord("LISTAGG") Then
                            ' LISTAGG(x, sep) WITHIN GROUP (ORDER BY y) -> LISTAGG(x, sep ORDER BY y): orafce's listagg is a plain aggregate
                            Dim g = NextSig(list, nx)
                            Simple(list(g).Items)
                            list(p).Items.Add(Sp(" "))
                            list(p).Items.AddRange(list(g).Items)
                            list.RemoveRange(i, g - i + 1)
                            i -= 1
                        ElseIf t.IsWord("NEXTVAL", "CURRVAL") AndAlso p >= 0 AndAlso list(p).IsOp(".") Then
                            ' seq.NEXTVAL / schema.seq.NEXTVAL -> nextval('schema.seq')
                            Dim start = p, name = ""
                            Do
                                Dim q = PrevSig(list, start)
                                If q < 0 OrElse (list(q).Kind <> TK.Word AndAlso list(q).Kind <> TK.QIdent) Then Exit Do
                                name = list(q).Text & If(name = "", "", "." & name)
                                start = q
                                Dim d = PrevSig(list, start)
                                If d < 0 OrElse Not list(d).IsOp(".") Then Exit Do
                                start = d
                            Loop
                            If name = "" Then Throw New NotSupportedException("." & t.Text & " without a sequence name")
                            list.RemoveRange(start, i - start + 1)
                            list.Insert(start, New Tok(TK.Word, t.Text.ToLowerInvariant() & "('" & name.Replace("'", "''") & "')"))
                            i = start
                        End If
                End Select
                i += 1
            End While
        End Sub

        ''' <summary>From list(i) on: [[AS] alias] FROM DUAL, or , more items FROM DUAL, and nothing more.</summary>
        Private Function FromDualAfter(list As List(Of Tok), i As Integer) As Boolean
            If i >= 0 AndAlso list(i).IsOp(",") Then
                While i >= 0 AndAlso Not list(i).IsWord("FROM") : i = NextSig(list, i) : End While
            Else
                If i >= 0 AndAlso list(i).IsWord("AS") Then i = NextSig(list, i)
                If i >= 0 AndAlso list(i).Kind = TK.Word AndAlso Not list(i).IsWord("FROM") Then i = NextSig(list, i)
            End If
            If i < 0 OrElse Not list(i).IsWord("FROM") Then Return False
            i = NextSig(list, i)
            Return i >= 0 AndAlso list(i).IsWord("DUAL") AndAlso NextSig(list, i) < 0
        End Function

        '''<summary>UPDATE t [a] SET t.col = ..: Oracle takes a target column qualified by the table or its alias; PostgreSQL wants it bare.</summary>
        Private Sub UpdateSetTargets(list As List(Of Tok))
            Dim u = NextSig(list, -1)
            If u < 0 OrElse Not list(u).IsWord("UPDATE") Then Return
            Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim k = NextSig(list, u)
            While k >= 0 AndAlso Not list(k).IsWord("SET")
                If list(k).Kind = TK.Word Then names.Add(list(k).Text)
                k = NextSig(list, k)
            End While
            While k >= 0 AndAlso Not list(k).IsWord("WHERE")
                Dim q = NextSig(list, k), d = If(q >= 0, NextSig(list, q), -1), c = If(d >= 0, NextSig(list, d), -1), eq = If(c >= 0, NextSig(list, c), -1)
                If (list(k).IsWord("SET") OrElse list(k).IsOp(",")) AndAlso eq >= 0 AndAlso list(q).Kind = TK.Word AndAlso names.Contains(list(q).Text) AndAlso
                    list(d).IsOp(".") AndAlso list(c).Kind = TK.Word AndAlso list(eq).IsOp("=") Then
                    list.RemoveRange(q, c - q)
                End If
                k = NextSig(list, k)
            End While
        End Sub

        ''' <summary>
        ''' = 'X ': a quoted value with trailing blanks, compared. Oracle compares a CHAR column with a text
        ''' literal blank-padded, so that 'X ' equals the 'X' stored; the code compares its fixed-width codes
        ''' and serials so (PharmacyDAL.BillCancelAndBarcode.vb:74 BMC_SLNO='serial ', and bill, customer, outlet, package, surgeon
        ''' and rate codes and a salutation's sex in InsuranceDAL.UpdateBillFinalDetails.vb, TheaterDAL.GetOPSurgenFeeDetailsEdit.vb, ..). The stand-in's
        ''' columns are text, where every blank counts: the literal goes without its trailing blanks. Not in
        ''' UPDATE's SET list, where = assigns, nor a literal of blanks only.
        ''' </summary>
        Private Sub BlankPadded(list As List(Of Tok))
            Dim setList = False
            For i = 0 To list.Count - 1
                Dim t = list(i), p = PrevSig(list, i)
                If t.IsWord("SET") Then setList = True
                If t.IsWord("WHERE") Then setList = False
                If t.Kind = TK.Group Then BlankPadded(t.Items)
                If t.Kind = TK.Str AndAlso Not setList AndAlso p >= 0 AndAlso list(p).IsOp("=") AndAlso t.Text.EndsWith(" '") AndAlso t.Text.Trim("'"c, " "c) <> "" Then
                    t.Text = t.Text.Substring(0, t.Text.Length - 1).TrimEnd(" "c) & "'"
                End If
            Next
        End Sub

        ' ---------------------------------------------------------------- SELECT blocks

        Private Sub Rewrite(list As List(Of Tok), ByRef aliasNo As Integer)
            For Each t In list
                If t.Kind = TK.Group Then Rewrite(t.Items, aliasNo)
            Next
            Dim starts As New List(Of Integer), setOps As New List(Of Integer)
            For i = 0 To list.Count - 1
                If list(i).IsWord("SELECT") Then starts.Add(i)
                If list(i).IsWord("UNION", "INTERSECT", "EXCEPT") Then setOps.Add(i)
            Next
            Dim compound = setOps.Count > 0
            For b = starts.Count - 1 To 0 Step -1
                Dim s = starts(b), e = list.Count
                For Each o In setOps
                    If o > s Then e = o : Exit For
                Next
                Dim isLast = Not setOps.Any(Function(o) o > s)
                RewriteBlock(list, s, e, compound, isLast, aliasNo)
            Next
        End Sub

        ''' <summary>
        ''' The row generator FROM DUAL CONNECT BY LEVEL &lt;= n (or &lt; n) becomes
        ''' FROM generate_series(1, n) AS dual_level(level): rows 1..n with LEVEL as their number.
        ''' Returns the block's new end.
        ''' </summary>
        Private Function RowGenerator(list As List(Of Tok), fromIdx As Integer, e As Integer) As Integer
            Dim cb = FindWord(list, fromIdx + 1, e, "CONNECT", "BY")
            Dim dual = NextSig(list, fromIdx)
            If cb < 0 OrElse dual < 0 OrElse Not list(dual).IsWord("DUAL") OrElse NextSig(list, dual) <> cb OrElse FindWord(list, fromIdx, e, "START", "WITH") >= 0 Then Return e
            Dim lv = NextSig(list, NextSig(list, cb))
            Dim op = If(lv >= 0, NextSig(list, lv), -1)
            If lv < 0 OrElse Not list(lv).IsWord("LEVEL") OrElse op < 0 OrElse Not (list(op).IsOp("<=") OrElse list(op).IsOp("<")) Then Return e
            Dim clauseEnd = e
            For Each kw In {New String() {"ORDER", "BY"}, New String() {"GROUP", "BY"}, New String() {"HAVING", Nothing}}
                Dim k = FindWord(list, op + 1, e, kw(0), kw(1))
                If k >= 0 AndAlso k < clauseEnd Then clauseEnd = k
            Next
            Dim expr = list.GetRange(op + 1, clauseEnd - op - 1)
            If expr.Any(Function(x) x.IsWord("PRIOR")) Then Return e
            Dim upper As New List(Of Tok) From {New Tok(TK.Word, If(list(op).IsOp("<"), "ceil", "floor")), New Tok(TK.Group, "") With {.Items = expr},
                                                Sp(" "), New Tok(TK.Word, "AS"), Sp(" "), New Tok(TK.Word, "integer")}
            Dim args As New List(Of Tok) From {New Tok(TK.Num, "1"), New Tok(TK.Op, ","), Sp(" "), New Tok(TK.Word, "CAST"), New Tok(TK.Group, "") With {.Items = upper}}
            If list(op).IsOp("<") Then args.AddRange({Sp(" "), New Tok(TK.Op, "-"), Sp(" "), New Tok(TK.Num, "1")})
            Dim series As New List(Of Tok) From {New Tok(TK.Word, "generate_series"), New Tok(TK.Group, "") With {.Items = args}, Sp(" "), New Tok(TK.Word, "AS"),
                                                 Sp(" "), New Tok(TK.Word, "dual_level"), New Tok(TK.Group, "") With {.Items = New List(Of Tok) From {New Tok(TK.Word, "level")}}, Sp(" ")}
            list.RemoveRange(cb, clauseEnd - cb)
            list.RemoveAt(dual)
            list.InsertRange(dual, series)
            Return e - (clauseEnd - cb) + series.Count - 1
        End Function

        ' ---------------------------------------------------------------- tree queries

        ''' <summary>
        ''' The tree query SELECT .. FROM .. [WHERE ..] [START WITH ..] CONNECT BY .. [ORDER SIBLINGS BY ..]
        ''' (PostgreSQL has no CONNECT BY) becomes WITH RECURSIVE .. SELECT .. FROM tree_walk, LATERAL ..,
        ''' with Oracle's meaning. tree_base: the rows of the FROM list joined by the WHERE conditions that
        ''' join two of its items or carry (+) (Oracle joins before the walk), each item's row kept whole
        ''' (tree_1, ..), its rank by the ORDER SIBLINGS BY keys (tree_ord) and the values PRIOR reads
        ''' (tree_p1, ..). tree_walk: the START WITH rows (every row without it) at level 1, then level by
        ''' level the rows the CONNECT BY condition joins to a row of the level above, carrying LEVEL
        ''' (level), the ranks from the root down (tree_path) and SYS_CONNECT_BY_PATH (tree_s1, ..). The
        ''' SELECT reads each item back under its own name, keeps the other WHERE conditions (Oracle
        ''' filters after the walk) and orders by tree_path: depth-first, siblings in ORDER SIBLINGS BY
        ''' order. Moves s and fromIdx past the WITH; returns the block's new end.
        ''' </summary>
        Private Function TreeQuery(list As List(Of Tok), ByRef s As Integer, ByRef fromIdx As Integer, e As Integer, ByRef aliasNo As Integer) As Integer
            e = CollectionRows(list, fromIdx, e)
            Dim cb = FindWord(list, fromIdx + 1, e, "CONNECT", "BY")
            If cb < 0 Then Return e
            Dim whereIdx = FindWord(list, fromIdx + 1, e, "WHERE"), sw = FindWord(list, fromIdx + 1, e, "START", "WITH")
            Dim tailIdx = {FindWord(list, fromIdx + 1, e, "ORDER"), FindWord(list, fromIdx + 1, e, "GROUP"), FindWord(list, fromIdx + 1, e, "HAVING"), e}.Where(Function(x) x >= 0).Min()
            Dim marks = {fromIdx, whereIdx, sw, cb, tailIdx}
            Dim clause = Function(k As Integer, words As Integer) As List(Of Tok)   ' the clause at k, without its key words
                             If k < 0 Then Return Nothing
                             Dim b = k
                             For w = 2 To words : b = NextSig(list, b) : Next
                             Return list.GetRange(b + 1, marks.Where(Function(x) x > k).Min() - b - 1)
                         End Function
            Dim fromToks = clause(fromIdx, 1), where = clause(whereIdx, 1), startWith = clause(sw, 2), connectBy = clause(cb, 2)
            Dim keys As New List(Of Tok), tail = list.GetRange(tailIdx, e - tailIdx)
            Dim sib = NextSig(list, tailIdx)
            ' ORDER SIBLINGS BY orders only rows of one parent: the keys rank the rows of tree_base, tree_path compares those ranks
            If tailIdx < e AndAlso list(tailIdx).IsWord("ORDER") AndAlso list(sib).IsWord("SIBLINGS") Then
                keys = Template("ORDER BY tree_x0", {list.GetRange(NextSig(list, sib) + 1, e - NextSig(list, sib) - 1)})
                tail = Template(" ORDER BY tree_walk.tree_path", {})
            ElseIf tail.All(Function(x) x.Kind = TK.Space) Then
                tail = Template(" ORDER BY tree_walk.tree_path", {})   ' without ORDER BY Oracle gives the rows depth-first too
            End If
            ' each FROM item's row goes through the walk whole, so that the SELECT reads its columns as written
            Dim names As New List(Of String), item As New List(Of Tok)
            For Each t In fromToks.Concat({New Tok(TK.Op, ",")})
                If Not t.IsOp(",") Then item.Add(t) : Continue For
                If ItemName(item.Where(Function(x) x.Kind <> TK.Space).ToList()) = "" Then Throw New NotSupportedException("CONNECT BY over a FROM item without a name")
                names.Add(item.Last(Function(x) x.Kind <> TK.Space).Text)
                item = New List(Of Tok)
            Next
            Dim hasOr = False
            Dim conds = If(where Is Nothing, New List(Of List(Of Tok)), SplitAnd(where, hasOr))
            If hasOr Then conds = New List(Of List(Of Tok)) From {where}
            ' Oracle applies the conditions that join two FROM items (or carry (+)) before the walk, the other ones after it
            Dim joins = conds.Where(Function(c) HasOuter(c) OrElse QualifiedBy(c, names).Count > 1).ToList()
            ' LEVEL is 1 in START WITH and the next level in CONNECT BY; PRIOR x is x on the row of the level above
            Dim priors As New List(Of List(Of Tok))
            If startWith IsNot Nothing Then TreeRefs(startWith, "1", priors)
            TreeRefs(connectBy, "(tree_w.level + 1)", priors)
            ' the select list: ROWNUM numbers the rows in tree order after the WHERE, named ROWNUM as Oracle does
            For k = s + 1 To fromIdx - 1
                If list(k).IsWord("ROWNUM") Then
                    Dim bare = (list(PrevSig(list, k)).IsWord("SELECT") OrElse list(PrevSig(list, k)).IsOp(",")) AndAlso (list(NextSig(list, k)).IsOp(",") OrElse list(NextSig(list, k)).IsWord("FROM"))
                    list(k).Text = "row_number() OVER (ORDER BY tree_walk.tree_path)" & If(bare, " AS rownum", "")
                End If
            Next
            ' SYS_CONNECT_BY_PATH(x, sep) is sep || x of each row from the root down: built up level by level
            Dim pieces As New List(Of List(Of Tok))
            PathPieces(list, s + 1, fromIdx, pieces)

            Dim parts As New List(Of List(Of Tok)) From {keys, fromToks, AndList("WHERE", joins)}
            Dim cols = String.Join(", ", names.Select(Function(n, k) n & " AS tree_" & (k + 1)))
            For k = 0 To priors.Count - 1 : cols &= ", tree_x" & parts.Count & " AS tree_p" & (k + 1) : parts.Add(priors(k)) : Next
            For k = 0 To pieces.Count - 1 : cols &= ", tree_x" & parts.Count & " AS tree_q" & (k + 1) : parts.Add(pieces(k)) : Next
            Dim base = Template("SELECT " & cols & ", row_number() OVER (tree_x0) AS tree_ord FROM tree_x1 tree_x2", parts)
            RewriteBlock(base, 0, base.Count, False, True, aliasNo)   ' its (+) joins as in any SELECT

            ' PostgreSQL reads the fields of a row kept whole from a subquery only at the level of its WITH: the WITH goes before the SELECT
            Dim rows = Function(r As String) String.Concat(names.Select(Function(n, k) ", LATERAL (SELECT (" & r & ".tree_" & (k + 1) & ").*) " & n))
            Dim path0 = String.Concat(pieces.Select(Function(p, k) ", tree_b.tree_q" & (k + 1) & " AS tree_s" & (k + 1)))
            Dim path1 = String.Concat(pieces.Select(Function(p, k) ", tree_w.tree_s" & (k + 1) & " || tree_c.tree_q" & (k + 1)))
            Dim walk = Template("WITH RECURSIVE tree_base AS (tree_x0), tree_walk AS (SELECT tree_b.*, 1 AS level, ARRAY[tree_b.tree_ord] AS tree_path" & path0 &
                                " FROM tree_base tree_b" & rows("tree_b") & " tree_x1 UNION ALL SELECT tree_c.*, tree_w.level + 1, tree_w.tree_path || tree_c.tree_ord" & path1 &
                                " FROM tree_walk tree_w, tree_base tree_c" & rows("tree_c") & " WHERE tree_x2) ", {base, AndList("WHERE", If(startWith Is Nothing, {}, {startWith})), connectBy})
            Dim from = Template(" tree_walk" & rows("tree_walk") & " tree_x0 tree_x1", {AndList("WHERE", conds.Except(joins)), tail})
            list.RemoveRange(fromIdx + 1, e - fromIdx - 1)
            list.InsertRange(fromIdx + 1, from)
            list.InsertRange(s, walk)
            s += walk.Count
            fromIdx += walk.Count
            Return fromIdx + 1 + from.Count
        End Function

        ''' <summary>TABLE (CAST (MULTISET (subquery) AS type)) alias -> LATERAL (subquery) alias(column_value):
        ''' Oracle's TABLE() gives a row per element of the collection, named COLUMN_VALUE, and sees the
        ''' FROM items before it. Returns the block's new end.</summary>
        Private Function CollectionRows(list As List(Of Tok), fromIdx As Integer, e As Integer) As Integer
            For i = fromIdx + 1 To e - 1
                Dim g = NextSig(list, i)
                If Not list(i).IsWord("TABLE") OrElse g < 0 OrElse list(g).Kind <> TK.Group Then Continue For
                Dim cast = list(g).Items.Where(Function(x) x.Kind <> TK.Space).ToList()
                If cast.Count <> 2 OrElse Not cast(0).IsWord("CAST") OrElse cast(1).Kind <> TK.Group Then Continue For
                Dim multiset = cast(1).Items.Where(Function(x) x.Kind <> TK.Space).ToList()
                If multiset.Count < 3 OrElse Not multiset(0).IsWord("MULTISET") OrElse multiset(1).Kind <> TK.Group OrElse Not multiset(2).IsWord("AS") Then Continue For
                Dim a = NextSig(list, g)
                If a < 0 OrElse list(a).Kind <> TK.Word Then Throw New NotSupportedException("TABLE(CAST(MULTISET(..))) without an alias")
                list(i).Text = "LATERAL"
                list(g).Items = multiset(1).Items
                list.Insert(a + 1, New Tok(TK.Group, "") With {.Items = New List(Of Tok) From {New Tok(TK.Word, "column_value")}})
                e += 1
            Next
            Return e
        End Function

        ''' <summary>The FROM items (of names) that cond names as name.column.</summary>
        Private Function QualifiedBy(cond As List(Of Tok), names As List(Of String)) As HashSet(Of String)
            Dim found As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To cond.Count - 1
                If cond(i).Kind = TK.Group Then found.UnionWith(QualifiedBy(cond(i).Items, names))
                Dim nx = NextSig(cond, i)
                If nx >= 0 AndAlso cond(nx).IsOp(".") AndAlso names.Contains(cond(i).Text, StringComparer.OrdinalIgnoreCase) Then found.Add(cond(i).Text)
            Next
            Return found
        End Function

        ''' <summary>LEVEL -> level; PRIOR x -> tree_w.tree_pK, x added to priors as the K-th.</summary>
        Private Sub TreeRefs(list As List(Of Tok), level As String, priors As List(Of List(Of Tok)))
            For i = list.Count - 1 To 0 Step -1
                If list(i).Kind = TK.Group Then TreeRefs(list(i).Items, level, priors)
                If list(i).IsWord("LEVEL") Then list(i).Text = level
                If list(i).IsWord("PRIOR") Then
                    Dim k = NextSig(list, i)
                    While NextSig(list, k) >= 0 AndAlso list(NextSig(list, k)).IsOp(".") : k = NextSig(list, NextSig(list, k)) : End While
                    priors.Add(list.GetRange(i + 1, k - i))
                    list.RemoveRange(i + 1, k - i)
                    list(i).Text = "tree_w.tree_p" & priors.Count
                End If
            Next
        End Sub

        ''' <summary>SYS_CONNECT_BY_PATH(x, sep) -> tree_walk.tree_sK, with (sep) || (x) added to pieces as the K-th.</summary>
        Private Sub PathPieces(list As List(Of Tok), from As Integer, [to] As Integer, pieces As List(Of List(Of Tok)))
            For i = from To [to] - 1
                Dim g = NextSig(list, i)
                If list(i).Kind = TK.Group Then PathPieces(list(i).Items, 0, list(i).Items.Count, pieces)
                If list(i).IsWord("SYS_CONNECT_BY_PATH") AndAlso g >= 0 AndAlso list(g).Kind = TK.Group Then
                    Dim args = list(g).Items, c = args.FindIndex(Function(x) x.IsOp(","))
                    pieces.Add(Template("(tree_x0) || (tree_x1)", {args.GetRange(c + 1, args.Count - c - 1), args.GetRange(0, c)}))
                    list(i).Text = "tree_walk.tree_s" & pieces.Count
                    list(g) = Sp("")
                End If
            Next
        End Sub

        ''' <summary>" keyword c1 AND c2 ..", or nothing without conditions.</summary>
        Private Function AndList(keyword As String, conds As IEnumerable(Of List(Of Tok))) As List(Of Tok)
            Dim res As New List(Of Tok)
            For Each c In conds
                res.AddRange({Sp(" "), New Tok(TK.Word, If(res.Count = 0, keyword, "AND")), Sp(" ")})
                res.AddRange(Trimmed(c))
            Next
            Return res
        End Function

        ''' <summary>The tokens of text, with each word tree_xK replaced by parts(K).</summary>
        Private Function Template(text As String, parts As IList(Of List(Of Tok))) As List(Of Tok)
            Dim toks = Parse(text, BindStyle.Positional, New PgTranslation())
            Fill(toks, parts)
            Return toks
        End Function

        Private Sub Fill(toks As List(Of Tok), parts As IList(Of List(Of Tok)))
            For i = toks.Count - 1 To 0 Step -1
                If toks(i).Kind = TK.Group Then Fill(toks(i).Items, parts)
                If toks(i).Kind = TK.Word AndAlso toks(i).Text.StartsWith("tree_x") Then
                    Dim part = parts(CInt(toks(i).Text.Substring(6)))
                    toks.RemoveAt(i)
                    toks.InsertRange(i, part)
                End If
            Next
        End Sub

        Private Function FindWord(list As List(Of Tok), from As Integer, [to] As Integer, word As String, Optional nextWord As String = Nothing) As Integer
            For i = from To [to] - 1
                If list(i).IsWord(word) Then
                    If nextWord Is Nothing Then Return i
                    Dim nx = NextSig(list, i)
                    If nx >= 0 AndAlso nx < [to] AndAlso list(nx).IsWord(nextWord) Then Return i
                End If
            Next
            Return -1
        End Function

        Private Class FromItem
            Public Toks As List(Of Tok)
            Public Name As String
            Public ReadOnly Conds As New List(Of List(Of Tok))
            Public ReadOnly Deps As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Public AllInner As Boolean
            Public Group As Integer
            Public ReadOnly Property IsOuter As Boolean
                Get
                    Return Conds.Count > 0
                End Get
            End Property
        End Class

        Private Sub RewriteBlock(list As List(Of Tok), s As Integer, e As Integer, compound As Boolean, isLast As Boolean, ByRef aliasNo As Integer)
            Dim fromIdx = FindWord(list, s + 1, e, "FROM")
            If fromIdx < 0 Then
                If HasOuter(list.GetRange(s, e - s)) Then Throw New NotSupportedException("(+) in a SELECT without FROM")
                Return
            End If
            e = RowGenerator(list, fromIdx, e)
            e = TreeQuery(list, s, fromIdx, e, aliasNo)
            ' ROWNUM as a column of the select list: Oracle numbers the rows before ORDER BY
            For k = s + 1 To fromIdx - 1
                Dim pk = PrevSig(list, k)
                If list(k).IsWord("ROWNUM") AndAlso Not (pk >= 0 AndAlso list(pk).IsOp(".")) Then list(k).Text = "row_number() over ()"
                ' also in parentheses: (ROWNUM) Itemslno, (rownum+1) ItemSlno
                If list(k).Kind = TK.Group AndAlso Not list(k).Items.Any(Function(x) x.IsWord("SELECT")) Then
                    For Each x In list(k).Items.Where(Function(y) y.IsWord("ROWNUM")) : x.Text = "row_number() over ()" : Next
                End If
            Next
            e = DistinctOrderBy(list, s, fromIdx, e, aliasNo)
            e = NestedAggregates(list, s, fromIdx, e, aliasNo)
            ' clause ends at this level
            Dim tailIdx = e
            For Each kw In {New String() {"GROUP", "BY"}, New String() {"HAVING", Nothing}, New String() {"ORDER", "BY"}, New String() {"ORDER", "SIBLINGS"},
                            New String() {"CONNECT", "BY"}, New String() {"START", "WITH"}, New String() {"FOR", "UPDATE"}}
                Dim k = FindWord(list, fromIdx + 1, e, kw(0), kw(1))
                If k >= 0 AndAlso k < tailIdx Then tailIdx = k
            Next
            Dim whereIdx = FindWord(list, fromIdx + 1, tailIdx, "WHERE")
            Dim fromEnd = If(whereIdx >= 0, whereIdx, tailIdx)

            ' FROM items, split at commas of this level
            Dim items As New List(Of FromItem)
            Dim cur As New List(Of Tok)
            For i = fromIdx + 1 To fromEnd - 1
                If list(i).IsOp(",") Then
                    items.Add(New FromItem With {.Toks = cur}) : cur = New List(Of Tok)
                Else
                    cur.Add(list(i))
                End If
            Next
            items.Add(New FromItem With {.Toks = cur})
            Dim fromChanged = False
            For Each it In items
                Dim sig = it.Toks.Where(Function(x) x.Kind <> TK.Space).ToList()
                If sig.Count > 0 AndAlso sig(0).Kind = TK.Group AndAlso sig(0).Items.Any(Function(x) x.Kind <> TK.Space) AndAlso
                    sig(0).Items.All(Function(x) x.Kind = TK.Space OrElse x.Kind = TK.QIdent OrElse x.IsOp(".") OrElse (x.Kind = TK.Word AndAlso Not x.IsWord("SELECT", "WITH"))) Then
                    ' Oracle takes a table name in parentheses, FROM (t); PostgreSQL only a subquery
                    Dim k = it.Toks.IndexOf(sig(0))
                    it.Toks.RemoveAt(k) : it.Toks.InsertRange(k, sig(0).Items)
                    sig = it.Toks.Where(Function(x) x.Kind <> TK.Space).ToList()
                    fromChanged = True
                End If
                If sig.Count = 1 AndAlso sig(0).Kind = TK.Group Then
                    ' PostgreSQL 15 wants an alias on a subquery in FROM
                    aliasNo += 1
                    it.Toks.Add(Sp(" ")) : it.Toks.Add(New Tok(TK.Word, "sq" & aliasNo))
                    sig = it.Toks.Where(Function(x) x.Kind <> TK.Space).ToList()
                    fromChanged = True
                End If
                it.Name = ItemName(sig)
            Next
            ' ROWNUM after ORDER BY or GROUP BY: Oracle numbers the rows as FROM/WHERE give them, before both.
            ' ORDER BY ROWNUM (PharmacyStoreDAL.PurchaseOrderDataAndCharges.vb:443) keeps that order: row_number() over (), as in the select
            ' list. GROUP BY ROWNUM (OPBillDAL.EditBlocksAndConsoleBill.vb:264) makes each row its own group; PostgreSQL takes no window
            ' function there, and the row ids (ctid) of the FROM tables tell the rows apart.
            Dim ob = FindWord(list, tailIdx, e, "ORDER", "BY"), gb = FindWord(list, tailIdx, e, "GROUP", "BY")
            For k = tailIdx To e - 1
                If Not list(k).IsWord("ROWNUM") OrElse list(PrevSig(list, k)).IsOp(".") Then Continue For
                If ob >= 0 AndAlso k > ob Then
                    list(k).Text = "row_number() over ()"
                ElseIf gb >= 0 AndAlso k > gb AndAlso FindWord(list, gb, k, "HAVING") < 0 Then
                    If items.Any(Function(x) TableName(x) = "" OrElse x.Toks.Any(Function(y) y.IsWord("JOIN"))) Then Throw New NotSupportedException("GROUP BY ROWNUM over a FROM item that is not a table")
                    list(k).Text = String.Join(", ", items.Select(Function(x) x.Name & ".ctid"))
                End If
            Next

            Dim conds As New List(Of List(Of Tok))
            Dim hasOr = False
            If whereIdx >= 0 Then conds = SplitAnd(list.GetRange(whereIdx + 1, tailIdx - whereIdx - 1), hasOr)
            Dim outer = HasOuter(list.GetRange(s, e - s))
            If outer AndAlso whereIdx < 0 Then Throw New NotSupportedException("(+) outside the WHERE clause")

            ' ROWNUM limits
            Dim limit As List(Of Tok) = Nothing
            Dim grouped = False, overOne = False
            For ci = conds.Count - 1 To 0 Step -1
                Dim l = RownumLimit(conds(ci))
                If l Is Nothing Then Continue For
                If limit IsNot Nothing Then Throw New NotSupportedException("two ROWNUM limits")
                If hasOr Then Throw New NotSupportedException("ROWNUM limit in a WHERE with a top-level OR")
                ' A limit before GROUP BY (IndentDAL.OutletListAndStockReturn.vb:260, AND ROWNUM <= 100 .. GROUP BY) or an aggregate: Oracle
                ' limits the rows FROM/WHERE give, before they are grouped. The block keeps its grouping over the
                ' rows whose row ids (ctid of each FROM table) are among the first n of the same FROM/WHERE.
                grouped = tailIdx < e AndAlso (FindWord(list, tailIdx, e, "GROUP", "BY") >= 0 OrElse FindWord(list, tailIdx, e, "HAVING") >= 0)
                For k = s + 1 To fromIdx - 1
                    Dim nx = NextSig(list, k)
                    If list(k).Kind = TK.Word AndAlso Aggregates.Contains(list(k).Text) AndAlso nx >= 0 AndAlso list(nx).Kind = TK.Group Then grouped = True
                Next
                ' Over one subquery with a name and no join (IPDiagnosisDAL.vb:247, SELECT min(..) FROM (.. ORDER BY ..)
                ' WHERE ROWNUM <= n), the block groups the subquery's first n rows, kept under that name.
                overOne = grouped AndAlso Not outer AndAlso items.Count = 1 AndAlso TableName(items(0)) = "" AndAlso items(0).Name <> "" AndAlso
                    Not items(0).Toks.Any(Function(y) y.IsWord("JOIN"))
                If grouped AndAlso Not overOne AndAlso (outer OrElse items.Any(Function(x) TableName(x) = "" OrElse x.Toks.Any(Function(y) y.IsWord("JOIN")))) Then
                    Throw New NotSupportedException("ROWNUM limit before GROUP BY over a FROM item that is not a table")
                End If
                limit = l
                conds.RemoveAt(ci)
            Next

            If outer Then
                If hasOr Then Throw New NotSupportedException("(+) in a WHERE with a top-level OR")
                JoinOuter(items, conds)
                fromChanged = True
            End If
            If Not fromChanged AndAlso limit Is Nothing Then Return
            If limit IsNot Nothing AndAlso overOne Then
                ' .. FROM (SELECT * FROM (..) sqN WHERE conds LIMIT n) sqN GROUP BY ..
                Dim sub1 = Template("(SELECT * FROM tree_x0 tree_x1 LIMIT tree_x2) " & items(0).Name, {items(0).Toks, AndList("WHERE", conds), limit})
                items(0).Toks = sub1
                conds.Clear()
                limit = Nothing
            End If

            ' rebuild the block
            Dim block As New List(Of Tok)
            block.AddRange(list.GetRange(s, fromIdx + 1 - s))
            block.Add(Sp(" "))
            If outer Then
                block.AddRange(RenderFrom(items))
            Else
                For k = 0 To items.Count - 1
                    If k > 0 Then block.Add(New Tok(TK.Op, ","))
                    block.AddRange(items(k).Toks)
                Next
            End If
            Dim kept = conds.Select(Function(c) Trimmed(c)).Where(Function(c) c.Count > 0).ToList()
            If limit IsNot Nothing AndAlso grouped Then
                ' .. WHERE conds AND (t1.ctid, ..) IN (SELECT t1.ctid, .. FROM .. WHERE conds LIMIT n) GROUP BY ..
                Dim ids = String.Join(", ", items.Select(Function(x) x.Name & ".ctid"))
                Dim from As New List(Of Tok)
                For k = 0 To items.Count - 1
                    If k > 0 Then from.Add(New Tok(TK.Op, ","))
                    from.AddRange(items(k).Toks)
                Next
                Dim firstRows = Template("SELECT " & ids & " FROM tree_x0 tree_x1 LIMIT tree_x2", {from, AndList("WHERE", kept), limit})
                kept.Add(Template("(" & ids & ") IN (tree_x0)", {firstRows}))
                limit = Nothing
            End If
            If kept.Count > 0 Then
                block.Add(Sp(" ")) : block.Add(New Tok(TK.Word, "WHERE")) : block.Add(Sp(" "))
                For k = 0 To kept.Count - 1
                    If k > 0 Then block.Add(Sp(" ")) : block.Add(New Tok(TK.Word, "AND")) : block.Add(Sp(" "))
                    block.AddRange(kept(k))
                Next
            End If
            block.Add(Sp(" "))
            Dim tail = list.GetRange(tailIdx, e - tailIdx)
            Dim after As New List(Of Tok)
            If limit IsNot Nothing Then
                Dim cut = tail.Count
                If compound AndAlso isLast Then
                    Dim o = FindWord(tail, 0, tail.Count, "ORDER", "BY")   ' the compound's ORDER BY stays outside
                    If o >= 0 Then cut = o
                Else
                    Dim f = FindWord(tail, 0, tail.Count, "FOR", "UPDATE")
                    If f >= 0 Then cut = f
                End If
                after = tail.GetRange(cut, tail.Count - cut)
                tail = tail.GetRange(0, cut)
                block.AddRange(tail)
                block.Add(Sp(" ")) : block.Add(New Tok(TK.Word, "LIMIT")) : block.Add(Sp(" "))
                block.AddRange(limit)
                block.Add(Sp(" "))
                If compound Then block = New List(Of Tok) From {New Tok(TK.Group, "") With {.Items = block}, Sp(" ")}
                block.AddRange(after)
            Else
                block.AddRange(tail)
            End If
            list.RemoveRange(s, e - s)
            list.InsertRange(s, block)
        End Sub

        ''' <summary>The table a FROM item reads (without its schema), "" for a subquery.</summary>
        Private Function TableName(it As FromItem) As String
            Dim sig = it.Toks.Where(Function(x) x.Kind <> TK.Space).ToList()
            Dim k = If(sig.Count > 2 AndAlso sig(1).IsOp("."), 2, 0)
            If sig.Count = 0 OrElse (sig(k).Kind <> TK.Word AndAlso sig(k).Kind <> TK.QIdent) Then Return ""
            Return sig(k).Text.Trim(""""c)
        End Function

        ''' <summary>Name a FROM item is reached by: its alias, else the table name without schema.</summary>
        Private Function ItemName(sig As List(Of Tok)) As String
            If sig.Count = 0 Then Return ""
            Dim last = sig(sig.Count - 1)
            If last.Kind = TK.Word OrElse last.Kind = TK.QIdent Then Return last.Text.Trim(""""c)
            Return ""
        End Function

        Private Function SplitAnd(toks As List(Of Tok), ByRef hasOr As Boolean) As List(Of List(Of Tok))
            Dim res As New List(Of List(Of Tok)), cur As New List(Of Tok)
            Dim caseDepth = 0, between = False
            For Each t In toks
                If t.Kind = TK.Word Then
                    If t.IsWord("CASE") Then caseDepth += 1
                    If t.IsWord("END") AndAlso caseDepth > 0 Then caseDepth -= 1
                    If caseDepth = 0 Then
                        If t.IsWord("BETWEEN") Then between = True
                        If t.IsWord("OR") Then hasOr = True
                        If t.IsWord("AND") Then
                            If between Then
                                between = False
                            Else
                                res.Add(cur) : cur = New List(Of Tok)
                                Continue For
                            End If
                        End If
                    End If
                End If
                cur.Add(t)
            Next
            res.Add(cur)
            Return res
        End Function

        ''' <summary>ROWNUM &lt;= x, ROWNUM &lt; x, ROWNUM = 1 (or mirrored): the LIMIT tokens, else Nothing.</summary>
        Private Function RownumLimit(cond As List(Of Tok)) As List(Of Tok)
            Dim sig = cond.Where(Function(z) z.Kind <> TK.Space).ToList()
            If sig.Count = 1 AndAlso sig(0).Kind = TK.Group Then sig = sig(0).Items.Where(Function(z) z.Kind <> TK.Space).ToList()
            If sig.Count <> 3 OrElse sig(1).Kind <> TK.Op Then Return Nothing
            Dim op = sig(1).Text, x As Tok
            If sig(0).IsWord("ROWNUM") Then
                x = sig(2)
            ElseIf sig(2).IsWord("ROWNUM") Then
                x = sig(0)
                op = If(op = ">=", "<=", If(op = ">", "<", If(op = "=", "=", "?")))
            Else
                Return Nothing
            End If
            ' A parenthesised expression (PatientDAL.PatientDatatableSearch.vb GetDatatablePagination, ROWNUM < ((page * size) + 1))
            ' goes to LIMIT as it is, as a bind does.
            If x.Kind <> TK.Num AndAlso x.Kind <> TK.Str AndAlso x.Kind <> TK.Bind AndAlso x.Kind <> TK.Group Then Throw New NotSupportedException("ROWNUM compared with an expression")
            Dim n As Long = 0
            Dim isNum = x.Kind <> TK.Bind AndAlso x.Kind <> TK.Group AndAlso Long.TryParse(x.Text.Trim("'"c).Trim(), n)
            If x.Kind <> TK.Bind AndAlso x.Kind <> TK.Group AndAlso Not isNum Then Throw New NotSupportedException("ROWNUM compared with " & x.Text)
            Select Case op
                Case "<="
                    Return New List(Of Tok) From {If(isNum, New Tok(TK.Num, CStr(Math.Max(n, 0))), x)}
                Case "<"
                    If isNum Then Return New List(Of Tok) From {New Tok(TK.Num, CStr(Math.Max(n - 1, 0)))}
                    Return New List(Of Tok) From {New Tok(TK.Group, "") With {.Items = New List(Of Tok) From {x, Sp(" "), New Tok(TK.Op, "-"), Sp(" "), New Tok(TK.Num, "1")}}}
                Case "="
                    If isNum AndAlso n = 1 Then Return New List(Of Tok) From {New Tok(TK.Num, "1")}
            End Select
            Throw New NotSupportedException("ROWNUM " & sig(1).Text & " " & x.Text)
        End Function

        ' ---------------------------------------------------------------- (+) outer joins

        Private Sub JoinOuter(items As List(Of FromItem), conds As List(Of List(Of Tok)))
            Dim byName As New Dictionary(Of String, FromItem)(StringComparer.OrdinalIgnoreCase)
            For Each it In items
                Dim sig = it.Toks.Where(Function(x) x.Kind <> TK.Space).ToList()
                If it.Name = "" OrElse sig.Any(Function(x) x.IsWord("JOIN")) Then Throw New NotSupportedException("(+) with a FROM item that is not a table or subquery with a name")
                If byName.ContainsKey(it.Name) Then Throw New NotSupportedException("(+) with two FROM items named " & it.Name)
                byName.Add(it.Name, it)
            Next
            Dim unqualified As New List(Of List(Of Tok))
            Dim unqCols As New Dictionary(Of List(Of Tok), List(Of String))
            For ci = conds.Count - 1 To 0 Step -1
                Dim quals As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim unq = False
                Dim cols As New List(Of String)
                TakeOuters(conds(ci), quals, unq, cols)
                unqCols(conds(ci)) = cols
                If quals.Count = 0 AndAlso Not unq Then Continue For
                If quals.Count > 1 OrElse (quals.Count = 1 AndAlso unq) Then Throw New NotSupportedException("(+) on two tables in one condition")
                If unq Then
                    unqualified.Add(conds(ci))
                Else
                    Dim it As FromItem = Nothing
                    If Not byName.TryGetValue(quals.First(), it) Then Throw New NotSupportedException("(+) on " & quals.First() & ", which is not in the FROM list")
                    it.Conds.Insert(0, Trimmed(conds(ci)))
                End If
                conds.RemoveAt(ci)
            Next
            If unqualified.Count > 0 Then
                Dim outers = items.Where(Function(x) x.IsOuter).ToList()
                For Each c In unqualified
                    Dim owner As FromItem = Nothing
                    If HasColumn IsNot Nothing Then
                        ' as Oracle, by the catalog: the one FROM table that has the column (NR_SLNO(+) is NURSE's, not
                        ' DOCTOR's, the table already outer-joined in LinesAndTubesCareDAL.CentralVenousAndArterialLine.vb:112)
                        Dim owners = items.Where(Function(x) unqCols(c).All(Function(col) HasColumn(TableName(x), col))).ToList()
                        If owners.Count = 1 Then owner = owners(0)
                    End If
                    If owner Is Nothing AndAlso outers.Count = 1 Then owner = outers(0)   ' no one table has it (a subquery's column): the one outer-joined table
                    If owner Is Nothing Then Throw New NotSupportedException("(+) on a column without its table name")
                    owner.Conds.Insert(0, Trimmed(c))
                Next
            End If
            ' dependencies and groups of items that must sit in one join chain
            For k = 0 To items.Count - 1 : items(k).Group = k : Next
            For Each it In items.Where(Function(x) x.IsOuter).ToList()
                For Each c In it.Conds : CollectRefs(c, it, byName) : Next
                it.Deps.Remove(it.Name)
                If it.Deps.Count = 0 AndAlso (Not it.AllInner OrElse items.Count = 1) Then
                    ' joined to no other table in this FROM (constants, binds, an outer query's
                    ' columns): Oracle ignores the (+) and the conditions filter as usual
                    conds.AddRange(it.Conds)
                    it.Conds.Clear()
                    it.AllInner = False
                End If
            Next
            For Each it In items.Where(Function(x) x.IsOuter)
                For Each d In it.Deps : Merge(items, it.Group, byName(d).Group) : Next
                If it.AllInner Then
                    For Each other In items.Where(Function(x) Not x.IsOuter) : Merge(items, it.Group, other.Group) : Next
                End If
            Next
        End Sub

        Private Sub Merge(items As List(Of FromItem), a As Integer, b As Integer)
            If a = b Then Return
            Dim keep = Math.Min(a, b), drop = Math.Max(a, b)
            For Each it In items
                If it.Group = drop Then it.Group = keep
            Next
        End Sub

        ''' <summary>Removes the (+) marks from cond and records the table each was on.</summary>
        Private Sub TakeOuters(list As List(Of Tok), quals As HashSet(Of String), ByRef unq As Boolean, cols As List(Of String))
            Dim i = 0
            While i < list.Count
                Dim t = list(i)
                If t.Kind = TK.Group Then TakeOuters(t.Items, quals, unq, cols)
                If t.Kind = TK.Outer Then
                    Dim p = PrevSig(list, i)
                    If p < 0 OrElse (list(p).Kind <> TK.Word AndAlso list(p).Kind <> TK.QIdent) Then Throw New NotSupportedException("(+) after something that is not a column")
                    Dim d = PrevSig(list, p)
                    If d >= 0 AndAlso list(d).IsOp(".") Then
                        Dim q = PrevSig(list, d)
                        If q < 0 OrElse (list(q).Kind <> TK.Word AndAlso list(q).Kind <> TK.QIdent) Then Throw New NotSupportedException("(+) after something that is not a column")
                        quals.Add(list(q).Text.Trim(""""c))
                    Else
                        unq = True
                        cols.Add(list(p).Text.Trim(""""c))
                    End If
                    list(i) = Sp(" ")   ' b.k(+)AND -> b.k AND
                End If
                i += 1
            End While
        End Sub

        ''' <summary>Records on item the FROM items that cond names (q.col), or AllInner for a bare column.</summary>
        Private Sub CollectRefs(list As List(Of Tok), it As FromItem, byName As Dictionary(Of String, FromItem))
            For i = 0 To list.Count - 1
                Dim t = list(i)
                If t.Kind = TK.Group Then CollectRefs(t.Items, it, byName) : Continue For
                If t.Kind <> TK.Word AndAlso t.Kind <> TK.QIdent Then Continue For
                Dim p = PrevSig(list, i), nx = NextSig(list, i)
                Dim afterDot = p >= 0 AndAlso list(p).IsOp(".")
                Dim beforeDot = nx >= 0 AndAlso list(nx).IsOp(".")
                If beforeDot Then
                    Dim name = t.Text.Trim(""""c)
                    If byName.ContainsKey(name) Then it.Deps.Add(name)
                ElseIf Not afterDot AndAlso Not (nx >= 0 AndAlso list(nx).Kind = TK.Group) AndAlso
                    t.Kind = TK.Word AndAlso Not NotColumns.Contains(t.Text) AndAlso t.Text.IndexOf("("c) < 0 Then
                    it.AllInner = True
                End If
            Next
        End Sub

        Private Function RenderFrom(items As List(Of FromItem)) As List(Of Tok)
            Dim res As New List(Of Tok)
            For Each g In items.Select(Function(x) x.Group).Distinct().OrderBy(Function(x) x).ToList()
                Dim members = items.Where(Function(x) x.Group = g).ToList()
                Dim inner = members.Where(Function(x) Not x.IsOuter).ToList()
                If inner.Count = 0 Then Throw New NotSupportedException("(+) joins that go round in a circle")
                If res.Count > 0 Then res.Add(New Tok(TK.Op, ",")) : res.Add(Sp(" "))
                Dim placed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For k = 0 To inner.Count - 1
                    If k > 0 Then res.Add(Sp(" CROSS JOIN "))
                    res.AddRange(Trimmed(inner(k).Toks))
                    placed.Add(inner(k).Name)
                Next
                Dim waiting = members.Where(Function(x) x.IsOuter).ToList()
                While waiting.Count > 0
                    Dim nxt = waiting.FirstOrDefault(Function(x) x.Deps.All(Function(d) placed.Contains(d)))
                    If nxt Is Nothing Then Throw New NotSupportedException("(+) joins that go round in a circle")
                    res.Add(Sp(" LEFT JOIN "))
                    res.AddRange(Trimmed(nxt.Toks))
                    res.Add(Sp(" ON "))
                    For k = 0 To nxt.Conds.Count - 1
                        If k > 0 Then res.Add(Sp(" AND "))
                        res.AddRange(nxt.Conds(k))
                    Next
                    placed.Add(nxt.Name)
                    waiting.Remove(nxt)
                End While
            Next
            res.Add(Sp(" "))
            Return res
        End Function

        ' ---------------------------------------------------------------- BEGIN proc(...); END;

        ''' <summary>DECLARE name type; ... BEGIN: adds the block's local variables to locals; returns BEGIN's index.</summary>
        Private Function DeclaredLocals(top As List(Of Tok), i As Integer, locals As HashSet(Of String)) As Integer
            i = NextSig(top, i)
            While i >= 0 AndAlso Not top(i).IsWord("BEGIN")
                If top(i).Kind <> TK.Word Then Throw New NotSupportedException("PL/SQL block with DECLARE")
                locals.Add(top(i).Text)
                While i >= 0 AndAlso Not top(i).IsOp(";") : i = NextSig(top, i) : End While
                If i >= 0 Then i = NextSig(top, i)
            End While
            If i < 0 Then Throw New NotSupportedException("PL/SQL block with DECLARE")
            Return i
        End Function

        Private Sub SplitBlock(top As List(Of Tok), first As Integer, tr As PgTranslation, locals As HashSet(Of String))
            Dim i = NextSig(top, first)
            While True
                If i < 0 Then Throw New NotSupportedException("PL/SQL block without END")
                If top(i).IsWord("END") Then
                    Dim k = NextSig(top, i)
                    If k >= 0 AndAlso top(k).IsOp(";") Then k = NextSig(top, k)
                    If k >= 0 Then Throw New NotSupportedException("text after END")
                    Exit While
                End If
                If top(i).IsWord("COMMIT") AndAlso NextSig(top, i) >= 0 AndAlso top(NextSig(top, i)).IsOp(";") Then
                    i = NextSig(top, NextSig(top, i))   ' COMMIT; in a block: the command's own transaction commits the calls, or they run in autocommit
                    Continue While
                End If
                ' v := f(args); runs f(args), the value of the local v not being read after the block
                If top(i).Kind = TK.Word AndAlso NextSig(top, i) >= 0 AndAlso top(NextSig(top, i)).IsOp(":=") Then i = NextSig(top, NextSig(top, i))
                ' name[.name] [(args)] ;
                Dim st As New PgStatement()
                Dim name As New StringBuilder()
                Do
                    If top(i).Kind <> TK.Word AndAlso top(i).Kind <> TK.QIdent Then Throw New NotSupportedException("PL/SQL block other than procedure calls")
                    name.Append(top(i).Text)
                    i = NextSig(top, i)
                    If i >= 0 AndAlso top(i).IsOp(".") Then
                        name.Append(".")
                        i = NextSig(top, i)
                    Else
                        Exit Do
                    End If
                    If i < 0 Then Throw New NotSupportedException("PL/SQL block other than procedure calls")
                Loop
                Dim args = ""
                If i >= 0 AndAlso top(i).Kind = TK.Group Then
                    For Each a In top(i).Items
                        If a.Kind = TK.Word AndAlso locals.Contains(a.Text) Then a.Text = "NULL"   ' a declared local as an argument (an OUT one the block never reads, e.g. ErrorMessage): its initial NULL
                    Next
                    args = Render(top(i).Items, st, False)
                    i = NextSig(top, i)
                End If
                If i < 0 OrElse Not top(i).IsOp(";") Then Throw New NotSupportedException("PL/SQL block other than procedure calls")
                st.ProcName = name.ToString()
                st.Sql = st.ProcName & "(" & args & ")"
                tr.Statements.Add(st)
                i = NextSig(top, i)
            End While
            If tr.Statements.Count = 0 Then Throw New NotSupportedException("empty PL/SQL block")
        End Sub

        ' ---------------------------------------------------------------- SELECT DISTINCT .. ORDER BY f(column)

        ''' <summary>
        ''' SELECT DISTINCT a, b .. ORDER BY f(a): Oracle orders a DISTINCT by any expression over the
        ''' selected columns, PostgreSQL only by the selected expressions; GROUP BY 1, 2 (the select
        ''' list by position) gives the same rows and takes such an ORDER BY. Returns the block's new end.
        ''' </summary>
        Private Function DistinctOrderBy(list As List(Of Tok), s As Integer, fromIdx As Integer, e As Integer, ByRef aliasNo As Integer) As Integer
            Dim d = NextSig(list, s), ob = FindWord(list, fromIdx + 1, e, "ORDER", "BY")
            If Not list(d).IsWord("DISTINCT") OrElse ob < 0 OrElse FindWord(list, fromIdx + 1, e, "GROUP", "BY") >= 0 OrElse
                Not list.GetRange(ob, e - ob).Any(Function(x) x.Kind = TK.Group) Then Return e
            If list(NextSig(list, d)).IsOp("*") AndAlso NextSig(list, NextSig(list, d)) = fromIdx Then
                ' SELECT DISTINCT * has no list to group by (PharmacyStoreDAL.PurchaseOrderListAndRequestItems.vb:206): SELECT * FROM (SELECT DISTINCT * FROM ..) ORDER BY ..
                Dim inner As New List(Of Tok) From {New Tok(TK.Word, "SELECT"), Sp(" ")}
                inner.AddRange(list.GetRange(d, ob - d))
                RewriteBlock(inner, 0, inner.Count, False, True, aliasNo)
                Dim from As New List(Of Tok) From {New Tok(TK.Word, "FROM"), Sp(" "), New Tok(TK.Group, "") With {.Items = inner}, Sp(" ")}
                list(d) = Sp(" ")
                list.RemoveRange(fromIdx, ob - fromIdx)
                list.InsertRange(fromIdx, from)
                Return e - (ob - fromIdx) + from.Count
            End If
            Dim grp As New List(Of Tok) From {New Tok(TK.Word, "GROUP"), Sp(" "), New Tok(TK.Word, "BY"), Sp(" "), New Tok(TK.Num, "1")}
            Dim cols = 1
            For k = d + 1 To fromIdx - 1
                Dim nx = NextSig(list, k)
                If list(k).IsOp("*") OrElse list(k).IsWord("OVER") OrElse (list(k).Kind = TK.Group AndAlso list(k).Items.Any(Function(x) x.IsWord("SELECT"))) OrElse
                    (list(k).Kind = TK.Word AndAlso Aggregates.Contains(list(k).Text) AndAlso nx >= 0 AndAlso list(nx).Kind = TK.Group) Then Return e
                If list(k).IsOp(",") Then
                    cols += 1
                    grp.AddRange({New Tok(TK.Op, ","), New Tok(TK.Num, CStr(cols))})
                End If
            Next
            grp.Add(Sp(" "))
            list(d) = Sp(" ")
            list.InsertRange(ob, grp)
            Return e + grp.Count
        End Function

        ' ---------------------------------------------------------------- aggregates over aggregates

        ''' <summary>
        ''' SELECT XMLAGG(.. COUNT(x) ..) .. GROUP BY g: Oracle takes an aggregate over aggregates (the
        ''' inner ones per group, the outer over the groups, one row); PostgreSQL nests none. The block
        ''' becomes SELECT XMLAGG(nested1) .. FROM (SELECT .. COUNT(x) .. nested1 FROM .. GROUP BY g) sq
        ''' [ORDER BY ..]. Returns the block's new end.
        ''' </summary>
        Private Function NestedAggregates(list As List(Of Tok), s As Integer, fromIdx As Integer, e As Integer, ByRef aliasNo As Integer) As Integer
            Dim exprs As New List(Of List(Of Tok))
            If FindWord(list, fromIdx + 1, e, "GROUP", "BY") >= 0 Then TakeNested(list.GetRange(s + 1, fromIdx - s - 1), exprs)
            If exprs.Count = 0 Then Return e
            Dim ob = FindWord(list, fromIdx + 1, e, "ORDER", "BY"), innerEnd = If(ob >= 0, ob, e)
            Dim inner As New List(Of Tok) From {New Tok(TK.Word, "SELECT"), Sp(" ")}
            For k = 0 To exprs.Count - 1
                If k > 0 Then inner.Add(New Tok(TK.Op, ","))
                inner.AddRange(exprs(k)) : inner.Add(Sp(" ")) : inner.Add(New Tok(TK.Word, "nested" & (k + 1)))
            Next
            inner.Add(Sp(" "))
            inner.AddRange(list.GetRange(fromIdx, innerEnd - fromIdx))
            RewriteBlock(inner, 0, inner.Count, False, True, aliasNo)
            aliasNo += 1
            Dim from As New List(Of Tok) From {New Tok(TK.Word, "FROM"), Sp(" "), New Tok(TK.Group, "") With {.Items = inner}, Sp(" "), New Tok(TK.Word, "sq" & aliasNo), Sp(" ")}
            list.RemoveRange(fromIdx, innerEnd - fromIdx)
            list.InsertRange(fromIdx, from)
            Return e - (innerEnd - fromIdx) + from.Count
        End Function

        ''' <summary>Moves the argument of each aggregate over aggregates in toks to exprs, leaving its column name nestedN.</summary>
        Private Sub TakeNested(toks As List(Of Tok), exprs As List(Of List(Of Tok)))
            For i = 0 To toks.Count - 1
                Dim nx = NextSig(toks, i)
                If toks(i).Kind = TK.Word AndAlso Aggregates.Contains(toks(i).Text) AndAlso nx >= 0 AndAlso toks(nx).Kind = TK.Group AndAlso HasAggregate(toks(nx).Items) Then
                    exprs.Add(toks(nx).Items)
                    toks(nx).Items = New List(Of Tok) From {New Tok(TK.Word, "nested" & exprs.Count)}
                ElseIf toks(i).Kind = TK.Group AndAlso Not toks(i).Items.Any(Function(x) x.IsWord("SELECT")) Then
                    TakeNested(toks(i).Items, exprs)
                End If
            Next
        End Sub

        ''' <summary>Whether toks call an aggregate (outside subqueries).</summary>
        Private Function HasAggregate(toks As List(Of Tok)) As Boolean
            For i = 0 To toks.Count - 1
                Dim nx = NextSig(toks, i)
                If toks(i).Kind = TK.Word AndAlso Aggregates.Contains(toks(i).Text) AndAlso nx >= 0 AndAlso toks(nx).Kind = TK.Group Then Return True
                If toks(i).Kind = TK.Group AndAlso Not toks(i).Items.Any(Function(x) x.IsWord("SELECT")) AndAlso HasAggregate(toks(i).Items) Then Return True
            Next
            Return False
        End Function

    End Module

End Namespace
