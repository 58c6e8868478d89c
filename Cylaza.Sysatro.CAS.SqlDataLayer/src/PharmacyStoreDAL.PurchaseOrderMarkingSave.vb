' Saves a purchase order in one OleDb transaction and returns the serial number it was saved
' under. It first reads a serial number, an order number and the financial year from database
' functions. It then inserts a PORDMAST header row for each entry of ItemListPordmast. For each
' entry of ItemList it works out discount, tax and the GST split, and inserts a PORDDETL row.
' After each detail row it rewrites the header totals, stamps the indent line with the order
' number and deletes the matching ORDERPREP rows. Every statement runs on the same command and
' transaction, and the commit happens only after both loops finish.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PharmacyStoreDAL

#Region "Purchase Order "
    ''' <summary>
    ''' Returns the trimmed FB_LAST_POSLNO value, which is stored as POC_SLNO on every header and
    ''' detail row and selects the rows for the totals update. Returns Nothing when any step inside
    ''' the Try throws, after the error is logged. Reads HoCode and StoreCounter from the session
    ''' and the raw URL from the request, so it needs an active HttpContext.
    ''' </summary>
    Public Function SavePurchaseOrderMarking(ByVal _PurchaseOrderMarkingDTO As PurchaseOrderMarkingDTO) As String

        ' Supplies both the connection string and the error logging used in the Catch block.
        Dim _AppSettings As New AppSettings
        Dim dt As New DataTable
        Dim dtTax As New DataTable
        Dim dtQuot As New DataTable
        Dim cmd As New OleDbCommand
        Dim Tran As OleDbTransaction
        Dim strSql As String = ""
        Dim FinYear As Integer
        ' Declared as Integer, so the quotation discount percentage read into it is converted to a
        ' whole number.
        Dim DisPer As Integer = 0
        Dim DisAmt As Double = 0
        Dim TotAMt As Double = 0
        Dim GstId As String = ""
        Dim TaxAmt As Double = 0
        Dim BudgetCode As String = ""
        Dim Budget As String = ""
        Dim FreeAmt As Integer = 0
        ' Discount amount in whole units. It is subtracted from the line value before tax and
        ' written to PDN_DISAMT.
        Dim TaxableAmtig As Integer = 0
        Dim QunQty As Integer = 0
        Dim QunFreeQty As Integer = 0
        Dim FreeQty As Integer = 0
        Dim purTax As Integer = 0
        Dim mrpTax As Integer = 0
        Dim freeTax As String = ""
        Dim OrdQty As Integer = 0
        Dim purperOrg As Integer = 0
        Dim TaxOnMrp As String = ""
        ' Starts as "N" and is overwritten only when a supplier row has a non-null SUC_IGST. The
        ' value left by the last header supplier is used for every detail line and for
        ' POC_IGSTBILL.
        Dim IGstId As String = "N"
        ' Set to True by any header supplier with a non-blank GSTIN and never set back to False.
        ' It decides whether detail lines get a GST split.
        Dim SupplierGst As Boolean = False
        ' These three totals add up across all detail lines and are written onto the header after
        ' each line.
        Dim Cgstamt As Double = 0
        Dim Sgstamt As Double = 0
        Dim Igstamt As Double = 0

        ' Used only to format OR_DATE for the ORDERPREP delete; the other date formats create
        ' their own instance.
        Dim cf As New ClassDbFunctions
        Dim cn As New OleDbConnection
        cn.ConnectionString = _AppSettings.GetConnectionString()
        ' The connection is opened before the Try, so a failure here reaches the caller instead of
        ' returning Nothing.
        cn.Open()
        cmd.Connection = cn
        Try

            ' Every later statement runs through this one command bound to the transaction, so all
            ' inserts, updates and deletes are committed together or not at all.
            Tran = cn.BeginTransaction()
            cmd.Transaction = Tran
            cmd.Connection = cn

            ' Passes the current year as four invariant-culture digits together with the session
            ' HoCode. The result is kept as a string and reused as POC_SLNO everywhere.
            strSql = "select FB_LAST_POSLNO(" & DateTime.Now.ToString("yyyy", _
                System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
            cmd.CommandText = strSql
            Budget = cmd.ExecuteScalar()

            strSql = ""
            ' The order number comes from GEN_PORDERNO for the session StoreCounter. It is written
            ' as PO_NO on header and detail rows and onto the indent lines.
            strSql = "select GEN_PORDERNO('" & HttpContext.Current.Session("StoreCounter") & "') from dual "
            cmd.CommandText = strSql
            BudgetCode = cmd.ExecuteScalar

            strSql = ""
            ' The financial year for today's date, stored in POC_FINYEAR.
            strSql = " select FN_GETFINYEAR (TO_DATE (sysdate)) from dual"
            cmd.CommandText = strSql
            FinYear = cmd.ExecuteScalar
            strSql = ""
            With _PurchaseOrderMarkingDTO

                ' All header rows share the single serial and order number fetched above, because
                ' those values are read only once before the loop.
                For Each PurchaseItem In .ItemListPordmast
                    With PurchaseItem
                        strSql = "select nvl(SUPPLIER.SUC_IGST,'N') SUC_IGST , SUPPLIER.SUC_GSTIN " & _
                                 "from SUPPLIER where su_code='" & Replace(.SU_CODE, "'", "''") & "'"
                        cmd.CommandText = strSql
                        dt = New DataTable
                        Using rs As OleDbDataReader = cmd.ExecuteReader
                            dt.Load(rs)
                        End Using
                        ' When the supplier code matches no row, IGstId and SupplierGst keep the
                        ' values from earlier entries.
                        If dt.Rows.Count > 0 Then
                            If IsDBNull(dt.Rows(0)("SUC_IGST")) = False Then
                                IGstId = Trim(dt.Rows(0)("SUC_IGST"))
                                ' A value that is blank after trimming falls back to "N".
                                If Len(IGstId) = 0 Then
                                    IGstId = "N"
                                End If
                            End If
                            If (IsDBNull(dt.Rows(0)("SUC_GSTIN"))) = False AndAlso Len(Trim(dt.Rows(0)("SUC_GSTIN"))) > 0 Then
                                SupplierGst = True
                            End If
                        End If
                        ' Concatenating with "" turns a missing row or a null column into an empty
                        ' string. An empty GstId then produces "N" for POC_GSTSUPPLIER.
                        strSql = "select SUC_GSTIN from supplier where su_code='" & Replace(.SU_CODE, "'", "''") & "'"
                        cmd.CommandText = strSql
                        GstId = cmd.ExecuteScalar & ""
                        strSql = ""
                        ' The values below match this column list by position, so any column added
                        ' or removed needs a value at the same position.
                        strSql = " INSERT INTO ""PORDMAST"" (""POD_DATE"", "
                        strSql = strSql & "                        ""SU_CODE"", "
                        strSql = strSql & "                        ""POC_TYPE"", "
                        strSql = strSql & "                        ""POC_REPNAME"", "
                        strSql = strSql & "                        ""POC_CANCEL"", "
                        strSql = strSql & "                        ""PON_AMOUNT"", "
                        strSql = strSql & "                        ""POC_CLOSE"", "
                        strSql = strSql & "                        ""POC_SLNO"", "
                        strSql = strSql & "                        ""PO_NO"", "
                        strSql = strSql & "                        ""US_CODE"", "
                        strSql = strSql & "                        ""POC_FINYEAR"", "
                        strSql = strSql & "                        ""ST_CODE"", "
                        strSql = strSql & "                        ""POC_DELIVERY"", "
                        strSql = strSql & "                        ""POC_PAYMENT"", "
                        strSql = strSql & "                        ""POC_REMARK"", "
                        strSql = strSql & "                        ""POC_DISPATCH"", "
                        strSql = strSql & "                        ""POC_QUOTNODT"", "
                        strSql = strSql & "                        ""POC_PRNO_DEPT"", "
                        strSql = strSql & "                        ""POC_BUDGET"", "
                        strSql = strSql & "                        ""PUR_PATH"", "
                        strSql = strSql & "                        ""MF_CODE"", "
                        strSql = strSql & "                        ""POC_REFNO"", "
                        strSql = strSql & "                        ""POC_QUOTNO"", "
                        strSql = strSql & "                        ""POC_ENQUIRYNO"", "
                        strSql = strSql & "                        ""POD_QUOT_DATE"", "
                        strSql = strSql & "                        ""POD_ENQUIRY_DATE"", "
                        strSql = strSql & "                        ""PDN_EXRATE"", "
                        strSql = strSql & "                        ""PON_CESS"", "
                        strSql = strSql & "                        ""PON_TAXAMT"", "
                        strSql = strSql & "                        ""PON_OTHRAMT"", "
                        strSql = strSql & "                        ""POD_VALIDUPTO"", "
                        strSql = strSql & "                        ""POC_MHCODE"", "
                        strSql = strSql & "                        ""POD_EDD"",POC_GSTSUPPLIER) "
                        ' POD_DATE takes the database clock, and POC_TYPE is always 'S'.
                        strSql = strSql & "     VALUES (SYSDATE, "
                        strSql = strSql & "             '" & Replace(.SU_CODE, "'", "''") & "',"
                        strSql = strSql & "             'S', "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        ' This is only the starting amount. The update after each detail line
                        ' replaces it with the running line total.
                        strSql = strSql & "              '" & Replace(.PON_AMOUNT, "'", "''") & "',"
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "              '" & Trim(Budget) & "',"
                        strSql = strSql & "            '" & Trim(BudgetCode) & "',"
                        strSql = strSql & "             '" & Replace(.US_CODE, "'", "''") & "',"
                        strSql = strSql & "             '" & FinYear & "',"
                        strSql = strSql & "            '" & Replace(.ST_CODE, "'", "''") & "',"
                        strSql = strSql & "              '" & Replace(.POC_DELIVERY, "'", "''") & "',"
                        strSql = strSql & "            '" & Replace(.POC_PAYMENT, "'", "''") & "',"
                        strSql = strSql & "              '" & Replace(.POC_REMARK, "'", "''") & "',"
                        strSql = strSql & "              '" & Replace(.POC_DISPATCH, "'", "''") & "',"
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        ' These three zeros fill PDN_EXRATE, PON_CESS and PON_TAXAMT. PON_TAXAMT
                        ' is overwritten later by the totals update.
                        strSql = strSql & "             '0.00', "
                        strSql = strSql & "             '0.00', "
                        strSql = strSql & "             '0.00', "
                        strSql = strSql & "             NULL, "


                        ' The .NET pattern and the Oracle mask must describe the same layout, or
                        ' to_date will reject the text or misread it.
                        strSql = strSql & "             to_date('" & (New ClassDbFunctions).GetDateString(.POD_VALIDUPTO, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),"
                        strSql = strSql & "              '" & Replace(.MH_CODE, "'", "''") & "',"

                        ' POC_GSTSUPPLIER is "Y" exactly when the second GSTIN lookup returned
                        ' non-empty text.
                        strSql = strSql & "              to_date('" & (New ClassDbFunctions).GetDateString(.POD_EDD, "dd/MM/yyyy") & "','dd/MM/yyyy'),'" & IIf(GstId <> "", "Y", "N") & "') "
                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()

                    End With
                Next
                ' Running totals for the whole order. After each line they are written to
                ' PON_TAXAMT and PON_AMOUNT.
                Dim TotTaxAmt As Double = 0
                Dim TotPoAmt As Double = 0
                For Each PurchaseItem In .ItemList
                    With PurchaseItem
                        strSql = ""
                        ' NVL turns nulls into 0. Only the first matching quotation row is used.
                        ' With no row, the discount, quoted quantity and quoted free quantity are
                        ' all 0.
                        strSql = " select NVL(QUN_DISPER,0)QUN_DISPER ,NVL(QUN_QTY,0)QUN_QTY ,NVL(QUN_FREEQTY,0) QUN_FREEQTY FROM quotationdetl where ""IT_CODE"" = '" & Replace(.IT_CODE, "'", "''") & "' AND ""QU_NO"" = '" & Replace(.QUNO, "'", "''") & "'"
                        cmd.CommandText = strSql
                        dt = New DataTable
                        Using rs As OleDbDataReader = cmd.ExecuteReader
                            dt.Load(rs)
                        End Using
                        If dt.Rows.Count > 0 Then
                            DisPer = dt.Rows(0)("QUN_DISPER")
                            QunQty = dt.Rows(0)("QUN_QTY")
                            QunFreeQty = dt.Rows(0)("QUN_FREEQTY")
                        Else
                            DisPer = 0
                            QunQty = 0
                            QunFreeQty = 0
                        End If
                        ' Example: rate 12.5, quantity 10, DisPer 5 gives 12.5*10*5/100 = 6.25,
                        ' which rounds to 6. With no quoted quantity the discount applies to one
                        ' unit: CInt(12.5*5/100) = CInt(0.625) = 1.
                        If DisPer > 0 Then

                            If QunQty > 0 Then
                                TaxableAmtig = CInt(Math.Round(CDbl(.PDN_RATE) * .ORN_MANUAL * DisPer / 100, 0))
                            Else
                                TaxableAmtig = CInt(.PDN_RATE * DisPer / 100)

                            End If
                        Else
                            TaxableAmtig = 0
                        End If
                        strSql = ""
                        ' Defaults are 0 for both percentages and 'Y' for the free-quantity tax
                        ' flag when the columns are null.
                        strSql = " select nvl(TXN_PURPER,0) txn_purper,nvl(txn_mrpper,0) txn_mrpr,nvl(txc_freeqtytax,'Y') freetax,TX_CODE from tax where TX_CODE= '" & Replace(.TAXCODE, "'", "''") & "'"
                        cmd.CommandText = strSql
                        dtTax = New DataTable
                        Using rs As OleDbDataReader = cmd.ExecuteReader
                            dtTax.Load(rs)
                        End Using
                        ' Reset for every line, so an unknown or empty tax code leaves no rates
                        ' from the previous item.
                        purTax = 0
                        mrpTax = 0
                        freeTax = ""
                        DisAmt = 0
                        If dtTax.Rows.Count > 0 Then
                            For i As Integer = 0 To dtTax.Rows.Count - 1
                                If dtTax.Rows(i)("TX_CODE") = .TAXCODE Then
                                    purTax = dtTax.Rows(i)("txn_purper")
                                    mrpTax = dtTax.Rows(i)("txn_mrpr")
                                    freeTax = dtTax.Rows(i)("freetax")
                                    ' Tax on the purchase rate after discount. Example: (10*12.5 -
                                    ' 6)*12*0.01 = 14.28. purTax is an Integer, so the table
                                    ' percentage arrives as a whole number.
                                    DisAmt = Math.Round((.ORN_MANUAL * Convert.ToDouble(.PDN_RATE) - TaxableAmtig - 0) * purTax * 0.01, 2)
                                End If
                            Next
                        End If


                        ' An empty tax code means no tax, a stored tax percent of 0 and "N" for
                        ' tax on MRP.
                        If .TAXCODE = "" Then
                            TaxAmt = 0
                            TaxOnMrp = "N"
                            purperOrg = 0
                        Else

                            ' When the free-quantity flag is "Y", the quoted quantity is added to
                            ' the ordered quantity in the tax base. Otherwise only ORN_MANUAL
                            ' counts.
                            If freeTax = "Y" Then
                                OrdQty = QunQty
                            Else
                                OrdQty = 0
                            End If
                            ' A positive MRP percentage switches to tax on original MRP. Example:
                            ' (10+0)*20*5*0.01 = 10.00. Otherwise the rate-based formula is used,
                            ' which equals DisAmt when OrdQty is 0.
                            If mrpTax > 0 Then

                                TaxOnMrp = "Y"
                                purperOrg = mrpTax
                                TaxAmt = Math.Round((.ORN_MANUAL + OrdQty) * .itn_originalmrp * mrpTax * 0.01, 2)
                            Else
                                TaxOnMrp = "N"
                                purperOrg = purTax
                                TaxAmt = Math.Round(((.ORN_MANUAL + OrdQty) * Convert.ToDouble(.PDN_RATE) - TaxableAmtig - 0) * (purTax * 0.01), 2)
                            End If
                        End If

                        If IsNothing(TaxAmt) Then
                            FreeAmt = FreeAmt + TaxAmt

                        End If
                        ' Line value is rate times quantity, minus discount, plus tax: 125 - 6 +
                        ' 14.28 = 133.28. When DisPer is 0, TaxableAmtig is already 0, so both
                        ' branches give the same result.
                        If DisPer > 0 Then
                            TotAMt = Convert.ToDouble(.PDN_RATE) * .ORN_MANUAL - TaxableAmtig + TaxAmt
                        Else
                            TotAMt = Convert.ToDouble(.PDN_RATE) * .ORN_MANUAL + TaxAmt
                        End If
                        ' Once the order reaches the quoted quantity, free units scale in
                        ' proportion: 25/10*2 = 5. Math.Round rounds halves to even, so 12.5 would
                        ' give 12. Below the quoted quantity, or with none quoted, the DTO's
                        ' ORN_FREE is used.
                        If QunQty > 0 And .ORN_MANUAL >= QunQty Then
                            If QunFreeQty = 0 Or IsNothing(QunFreeQty) Then
                                FreeQty = 0
                            Else
                                FreeQty = Math.Round(.ORN_MANUAL / QunQty * QunFreeQty)
                            End If
                        Else
                            FreeQty = .ORN_FREE
                        End If
                        ' Makes the paise of DisAmt even by adding 0.01 when they are odd.
                        ' Example: 14.27 has 27 paise, which is odd, so it becomes 14.28, while
                        ' 14.28 stays as it is. FormatNumber to two places removes floating
                        ' residue such as 27.000000000000004 before the Mod test.
                        If Math.Abs(DisAmt - Fix(DisAmt)) <> 0 Then
                            Dim PaiseDis As Double = Math.Abs(DisAmt - Fix(DisAmt))
                            PaiseDis = FormatNumber((PaiseDis * 100), 2, , , False)

                            If PaiseDis <> 0 Then
                                If ((PaiseDis Mod 2) <> 0) Then
                                    DisAmt = FormatNumber((DisAmt + 0.01), 2, , , False)
                                End If
                            End If
                        End If
                        ' Declared inside the loop so each line's GST figures start at zero.
                        Dim dtTax1 As New DataTable
                        Dim strsql1 As String = ""
                        Dim cgstper As Double = 0
                        Dim sgstper As Double = 0
                        Dim Cgst As Double = 0
                        Dim Sgst As Double = 0
                        Dim taxableamtcgst As Double = 0
                        Dim taxableamtsgst As Double = 0
                        Dim Amtsgst As Double = 0
                        Dim AmtCgst As Double = 0
                        ' The GST split happens only when a header supplier had a GSTIN and the
                        ' item exists in meddesc. Otherwise all the GST fields stay 0.
                        If SupplierGst Then
                            strsql1 = "select nvl(ITN_CGSTPER,0) ITN_CGSTPER, nvl(ITN_SGSTPER,0) ITN_SGSTPER, nvl(ITN_STRIP,0) ITN_STRIP from meddesc where it_code='" & Replace(Trim(.IT_CODE), "'", "''") & "'"
                            cmd.CommandText = strsql1

                            Using rs As OleDbDataReader = cmd.ExecuteReader
                                dtTax1.Load(rs)
                            End Using

                            If dtTax1.Rows.Count > 0 Then
                                ' For an IGST supplier, the whole tax amount goes to IGST and the
                                ' tax percent is stored as the IGST rate. The matching header
                                ' total is Igstamt.
                                If UCase(IGstId) = "Y" Then
                                    taxableamtcgst = purperOrg
                                    AmtCgst = DisAmt
                                    Igstamt += AmtCgst
                                Else
                                    ' Val returns 0 for text it cannot read as a number.
                                    If Not IsDBNull(dtTax1.Rows(0)("ITN_CGSTPER")) Then
                                        cgstper = Val(dtTax1.Rows(0)("ITN_CGSTPER"))
                                    End If
                                    If Not IsDBNull(dtTax1.Rows(0)("ITN_SGSTPER")) Then
                                        sgstper = Val(dtTax1.Rows(0)("ITN_SGSTPER"))
                                    End If
                                    ' When only one share is set, the other becomes its complement
                                    ' to 100. When both are 0, the whole amount falls to SGST.
                                    If cgstper > 0 AndAlso sgstper <= 0 Then
                                        sgstper = 100 - cgstper
                                    ElseIf sgstper > 0 AndAlso cgstper <= 0 Then
                                        cgstper = 100 - sgstper
                                    End If
                                    ' The rate and the amount are both split by the CGST share.
                                    ' Example: percent 12 with a 50 share gives rates 6 and 6.
                                    ' DisAmt 14.28 gives 7.14 CGST and 7.14 SGST.
                                    Cgst = purperOrg * cgstper * 0.01
                                    Sgst = (purperOrg - Cgst)

                                    taxableamtsgst = DisAmt * cgstper * 0.01
                                    Amtsgst = (DisAmt - taxableamtsgst)

                                    Cgstamt += taxableamtsgst
                                    Sgstamt += Amtsgst
                                End If
                            End If
                        End If

                        ' The header tax total adds up DisAmt, the rate-based tax, while the order
                        ' total adds up each line value.
                        TotTaxAmt += DisAmt
                        TotPoAmt += TotAMt
                        strSql = ""


                        ' As with the header, the values match this column list by position.
                        strSql = "INSERT INTO ""PORDDETL"" (""IT_CODE"", "
                        strSql = strSql & "                        ""ITC_PURTYPE"", "
                        strSql = strSql & "                        ""PDN_QTY"", "
                        strSql = strSql & "                        ""ITC_FRETYPE"", "
                        strSql = strSql & "                        ""PDN_FREE"", "
                        strSql = strSql & "                        ""PDN_RATE"", "
                        strSql = strSql & "                        ""TX_CODE"", "
                        strSql = strSql & "                        ""PDN_DISPER"", "
                        strSql = strSql & "                        ""PDN_DISAMT"", "
                        strSql = strSql & "                        ""PDN_ORIGINALMRP"", "
                        strSql = strSql & "                        ""T_DLYDATE"", "
                        strSql = strSql & "                        ""PDN_VALUE"", "
                        strSql = strSql & "                        ""POC_SLNO"", "
                        strSql = strSql & "                        ""PDN_SUPQTY"", "
                        strSql = strSql & "                        ""POD_DATE"", "
                        strSql = strSql & "                        ""PO_NO"", "
                        strSql = strSql & "                        ""PDN_SUPFRQTY"", "
                        strSql = strSql & "                        ""POC_CANCEL"", "
                        strSql = strSql & "                        ""ITN_STRIP"", "
                        strSql = strSql & "                        ""PDN_TAXAMT"", "
                        strSql = strSql & "                        ""IN_NO"", "
                        strSql = strSql & "                        ""QU_NO"", "
                        strSql = strSql & "                        ""ST_CODE"", "
                        strSql = strSql & "                        ""PDC_QUOTDOCNO"", "
                        strSql = strSql & "                        ""PDN_MRP"", "
                        strSql = strSql & "                        ""PDN_ORDER"", "
                        strSql = strSql & "                        ""PDN_SPECIFICATION"", "
                        strSql = strSql & "                        ""PON_CESS"", "
                        strSql = strSql & "                        ""PON_PACK"", "
                        strSql = strSql & "                        ""PON_TAXPER"", "
                        strSql = strSql & "                        ""POC_MHCODE"", "
                        ' The GST values below are written in this order: IGST amount, IGST rate,
                        ' CGST amount, SGST amount, CGST rate, SGST rate. The local variable names
                        ' do not match these columns, so keep the order when editing.
                        strSql = strSql & "PDN_IGSTAMT, "
                        strSql = strSql & "PDN_IGSTPER, "
                        strSql = strSql & "PDN_CGSTAMT, "
                        strSql = strSql & "PDN_SGSTAMT, "
                        strSql = strSql & "PDN_CGSTPER, "
                        strSql = strSql & "PDN_SGSTPER, "
                        strSql = strSql & "                        ""POC_TAXONMRP"") "
                        strSql = strSql & "     VALUES ('" & Replace(.IT_CODE, "'", "''") & "',"
                        strSql = strSql & "             '" & Replace(.itc_purtype, "'", "''") & "',"
                        ' PDN_QTY takes ORN_MANUAL, and PDN_FREE takes the free quantity worked
                        ' out above.
                        strSql = strSql & "             '" & Replace(.ORN_MANUAL, "'", "''") & "',"
                        strSql = strSql & "            '" & Replace(.itc_fretype, "'", "''") & "',"
                        strSql = strSql & "            '" & FreeQty & "',"
                        strSql = strSql & "             '" & Replace(.PDN_RATE, "'", "''") & "',"
                        strSql = strSql & "            '" & Replace(.TAXCODE, "'", "''") & "',"
                        ' dt still holds the quotation lookup for this item, so the raw QUN_DISPER
                        ' is stored rather than the Integer DisPer.
                        If dt.Rows.Count > 0 Then
                            strSql = strSql & "            '" & dt.Rows(0)("QUN_DISPER") & "',"
                        Else
                            strSql = strSql & "             '0.0000', "

                        End If
                        strSql = strSql & "            '" & Trim(TaxableAmtig) & "',"
                        strSql = strSql & "             '" & Replace(.itn_originalmrp, "'", "''") & "',"
                        ' T_DLYDATE comes from the item's validupto, formatted to match the Oracle
                        ' mask.
                        strSql = strSql & "             to_date('" & (New ClassDbFunctions).GetDateString(.validupto, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),"
                        ' Formatted with the invariant culture so the decimal separator is always
                        ' a dot.
                        strSql = strSql & "             '" & TotAMt.ToString(System.Globalization.CultureInfo.InvariantCulture) & "',"
                        strSql = strSql & "              '" & Trim(Budget) & "',"
                        strSql = strSql & "             '0.000', "
                        strSql = strSql & "             sysdate, "
                        strSql = strSql & "            '" & Trim(BudgetCode) & "',"
                        strSql = strSql & "             '0.000', "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "              '" & Replace(.itn_strip, "'", "''") & "',"

                        ' Written as a bare numeric literal, unlike most other values, which are
                        ' quoted strings.
                        strSql = strSql & "             " & TaxAmt.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
                        strSql = strSql & "             '" & Replace(.IN_NO, "'", "''") & "',"
                        strSql = strSql & "             '" & Replace(.QUNO, "'", "''") & "',"
                        strSql = strSql & "            '" & Replace(.ST_CODE, "'", "''") & "',"
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             '" & Replace(.itn_mrp, "'", "''") & "', "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             NULL, "
                        strSql = strSql & "             '0.00', "
                        strSql = strSql & "              '" & Replace(.itn_pack, "'", "''") & "',"
                        ' PON_TAXPER stores the percent actually used: the MRP percent, the
                        ' purchase percent, or 0.
                        strSql = strSql & "             '" & purperOrg & "', "
                        strSql = strSql & "             '" & Replace(.MHCODE, "'", "''") & "', "
                        strSql = strSql & "             '" & AmtCgst.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', "
                        strSql = strSql & "             '" & taxableamtcgst & "', "
                        strSql = strSql & "             '" & taxableamtsgst & "', "
                        strSql = strSql & "             '" & Amtsgst & "', "
                        strSql = strSql & "             '" & Cgst & "', "
                        strSql = strSql & "             '" & Sgst & "', "
                        strSql = strSql & "             '" & TaxOnMrp & "') "

                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()

                        strSql = ""

                        ' Runs after every line with the running totals, so the final line leaves
                        ' the totals for the whole order. It matches by POC_SLNO, so all header
                        ' rows inserted above receive the same figures.
                        strSql = "update PORDMAST set PON_TAXAMT=" & TotTaxAmt.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",PON_AMOUNT=" & TotPoAmt.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", POC_GSTSUPPLIER = '" & If(SupplierGst, "Y", "N") & "', PON_IGSTAMT = '" & Igstamt.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', PON_CGSTAMT = '" & Cgstamt.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', PON_SGSTAMT = '" & Sgstamt.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', POC_IGSTBILL = '" & UCase(IGstId) & "' where POC_SLNO='" & Trim(Budget) & "'"
                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()


                        strSql = ""
                        ' Links the indent line to the new order number. The row is identified by
                        ' serial, item, store and line number.
                        strSql = " UPDATE indentdetl "
                        strSql = strSql & "   SET po_no =  '" & Trim(BudgetCode) & "'"
                        strSql = strSql & " WHERE     inc_slno ='" & Replace(.INC_SLNO, "'", "''") & "'"
                        strSql = strSql & "       AND it_code = '" & Replace(.IT_CODE, "'", "''") & "'"
                        strSql = strSql & "       AND st_code = '" & Replace(.ST_CODE, "'", "''") & "'"
                        strSql = strSql & "       AND itn_slno = '" & Replace(.ITN_SLNO, "'", "''") & "'"
                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()

                        strSql = ""
                        ' Removes the prepared-order rows for this item, supplier, store and
                        ' indent that fall anywhere within OR_DATE's day, from 00:00:00 to
                        ' 23:59:59.
                        strSql = " DELETE FROM  ORDERPREP       WHERE      IT_CODE  = '" & Replace(.IT_CODE, "'", "''") & "' "
                        strSql = strSql & "            AND  SU_CODE  = '" & Replace(.SU_CODE, "'", "''") & "'  AND  ST_CODE  = '" & Replace(.ST_CODE, "'", "''") & "' "
                        strSql = strSql & "        AND  OR_DATE  between to_date('" & cf.GetDateString(.OR_DATE, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        strSql = strSql & " and  to_date('" & cf.GetDateString(.OR_DATE, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                        strSql = strSql & "            AND  IN_NO  = '" & Replace(.IN_NO, "'", "''") & "'"
                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()
                    End With
                Next

            End With


            ' Reached only if every statement in both loops succeeded.
            Tran.Commit()
            cn.Close()

            Return Trim(Budget)

        Catch ex As Exception
            ' Logs the class, the method, the exception message and the request's raw URL, so this
            ' also relies on HttpContext.Current.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The transaction is never committed on this path, and callers see Nothing instead of
            ' a serial number.
            Return Nothing
        Finally
            ' Runs on both paths. Disposing the connection after a failure closes it with the
            ' transaction still uncommitted.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

#End Region
End Class
