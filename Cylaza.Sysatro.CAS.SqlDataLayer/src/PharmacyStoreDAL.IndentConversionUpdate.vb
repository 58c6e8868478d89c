' Turns a batch of indents into supplier purchase orders and clears matching order-preparation
' rows, all inside one OleDb transaction on the connection string from AppSettings. Each
' IndentsToConvert entry gets a PO number and serial from database functions, a PORDMAST header,
' one PORDDETL row per detail line, and a final header update with the summed totals. Each line's
' quantity, discount, tax and GST figures come from quotation, tax and item rows. The
' IndentsToDelete list is processed only after every PO is written, and then the transaction
' commits. Any exception is logged, rolls back all work including earlier POs, and makes the
' function return False.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Security
Imports System.Web

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns True only when every PO and every deletion succeeded and the transaction committed.
    ''' stcode is the store code used for PO numbering, the header, the indent links and the detail
    ''' rows. The session must hold "UserCode" and "HoCode", since both are read through
    ''' HttpContext.Current. An empty indent list still runs the deletions and commits.
    ''' </summary>
    Public Function UpdateIndentConversion(ByVal _IndentsList As List(Of Core.IndentsToConvert), ByVal stcode As String, ByVal _IndentDeletionList As List(Of Core.IndentsToDelete)) As Boolean

        Dim _Status As Boolean
        Dim _AppSettings As New AppSettings
        Dim _Connection As New OleDbConnection
        Dim _Command As New OleDbCommand
        Dim _Trans As OleDbTransaction
        Dim _Qry As String = ""
        ' Hold the PO number and PO serial of the entry being converted. The header insert, the
        ' indentdetl links, each detail insert and the closing header update all reuse them, so
        ' they must stay fixed for the whole inner loop.
        Dim _PONoObj As Object, _POSlnoObj As Object
        Dim _Value As Double
        Dim _DiscPer As Double, _DiscAmt As Double, _OrgVal As Double, _VAT As Double
        Dim _SupDS As New DataTable
        ' _Igst and _GSTSupplier describe the current supplier, and the three totals accumulate
        ' GST amounts across that supplier's lines. All are reset at the start of each entry so
        ' one PO never inherits another's figures.
        Dim _Igst As String
        Dim _GSTSupplier As Boolean
        Dim _CGSTTot As Double = 0
        Dim _SGSTTot As Double = 0
        Dim _IGSTTot As Double = 0


#Region "Update & Load Variables"
        Dim _Net As Double
        Dim _POSlno As String
        Dim _DetailsDS As DataTable
        Dim _OrgMRP As Double
        Dim _Tax As String = ""
        Dim _Slno As Integer
        Dim _Quotqty As Double
        Dim _QuotFreqty As Double
        Dim _FreeQty As Double
        Dim _FreeVal As Double
        Dim _TotalOrd As Double
        Dim _TotalOrdValue As Double
        Dim _RecQty As Double
        Dim _ItemCode As String
        Dim _TotalFOC As Double

#End Region

        ' Opening the connection and beginning the transaction happen before the Try. A failure
        ' here therefore reaches the caller as an exception rather than a False result, and
        ' nothing is logged.
        _Connection.ConnectionString = _AppSettings.GetConnectionString
        _Connection.Open()

        _Command.Connection = _Connection
        _Trans = _Connection.BeginTransaction
        ' Every statement in the method runs on this one command object, so each step must clear
        ' Parameters and set CommandText before executing, as the steps below do.
        _Command.Transaction = _Trans

        Try

            ' Each entry becomes exactly one purchase order; entries are processed in list order
            ' and all share the single transaction.
            For Each _Detl As IndentsToConvert In _IndentsList
                _Igst = "N"
                _GSTSupplier = False
                _CGSTTot = 0
                _SGSTTot = 0
                _IGSTTot = 0
                ' The PO number comes from the database function gen_porderno, given the trimmed
                ' store code.
                _Qry = "select gen_porderno(?) from dual"
                _PONoObj = New Object
                _Command.Parameters.Clear()
                AddTextParameter(_Command, Trim(stcode))
                _Command.CommandText = _Qry
                _PONoObj = _Command.ExecuteScalar
                If IsNothing(_PONoObj) Then
                    Throw New Exception("Unable to create PO number")
                End If

                ' The serial comes from FB_LAST_POSLNO with the current calendar year and the
                ' session's "HoCode". It later locates the header row in the closing PORDMAST
                ' update through POC_SLNO.
                _Qry = "select FB_LAST_POSLNO(?, ? ) from dual"
                _POSlnoObj = New Object
                _Command.Parameters.Clear()
                AddTextParameter(_Command, Now.Year.ToString())
                AddTextParameter(_Command, Trim(HttpContext.Current.Session.Item("HoCode")))
                _Command.CommandText = _Qry
                _POSlnoObj = _Command.ExecuteScalar
                If IsNothing(_POSlnoObj) Then
                    Throw New Exception("Unable to create PO Next Serail")
                End If

                ' nvl gives "N" when SUC_IGST is NULL, and the blank check below also maps an
                ' all-space value to "N". A supplier with no row keeps the defaults set at the top
                ' of the loop: IGST "N" and not GST-registered.
                _Qry = "select nvl(SUPPLIER.SUC_IGST,'N') SUC_IGST , SUPPLIER.SUC_GSTIN from SUPPLIER where su_code=?"
                _Command.Parameters.Clear()
                AddTextParameter(_Command, _Detl.Supplier)
                _Command.CommandText = _Qry
                _SupDS = New DataTable
                Using _SupReader As OleDbDataReader = _Command.ExecuteReader
                    _SupDS.Load(_SupReader)
                End Using
                If _SupDS.Rows.Count > 0 Then
                    If Not IsDBNull(_SupDS.Rows(0).Item("SUC_IGST")) Then
                        _Igst = Trim(_SupDS.Rows(0).Item("SUC_IGST"))
                        If Len(_Igst) = 0 Then
                            _Igst = "N"
                        End If
                    End If

                    ' The supplier counts as GST-registered only when SUC_GSTIN is non-NULL and
                    ' not blank after trimming. This flag alone decides whether the per-line GST
                    ' split runs.
                    If Not IsDBNull(_SupDS.Rows(0).Item("SUC_GSTIN")) Then
                        If Len(Trim(_SupDS.Rows(0).Item("SUC_GSTIN"))) > 0 Then
                            _GSTSupplier = True
                        End If
                    End If
                End If

                ' The header is inserted before any detail line, so PORDDETL rows refer to an
                ' existing PO. Its tax amount starts at zero and PON_AMOUNT starts at the entry's
                ' Payment value; the totals update after the lines overwrites both.
                _Qry = " INSERT INTO PORDMAST (POD_DATE, "
                _Qry += "SU_CODE, "
                _Qry += "POC_TYPE, "
                _Qry += "POC_REPNAME, "
                _Qry += "POC_CANCEL, "
                _Qry += "PON_AMOUNT, "
                _Qry += "POC_CLOSE, "
                _Qry += "POC_SLNO, "
                _Qry += "PO_NO, "
                _Qry += "US_CODE, "
                _Qry += "POC_FINYEAR, "
                _Qry += "ST_CODE, "
                _Qry += "POC_DELIVERY, "
                _Qry += "POC_PAYMENT, "
                _Qry += "POC_REMARK, "
                _Qry += "POC_DISPATCH, "
                _Qry += "POC_BUDGET, "
                _Qry += "PUR_PATH, "
                _Qry += "MF_CODE, "
                _Qry += "POC_REFNO, "
                _Qry += "POC_QUOTNO, "
                _Qry += "POC_ENQUIRYNO, "
                _Qry += "POD_QUOT_DATE, "
                _Qry += "POD_ENQUIRY_DATE, "
                _Qry += "PDN_EXRATE, "
                _Qry += "PON_CESS, "
                _Qry += "PON_TAXAMT, "
                _Qry += "POC_MHCODE,"
                _Qry += "POD_VALIDUPTO ,"
                _Qry += "POD_EDD) "
                _Qry += "VALUES (sysdate, "

                _Qry += "?, "
                _Qry += "'S', "
                _Qry += "NULL, "
                _Qry += "NULL, "
                _Qry += "" & _Detl.Payment & ", "
                _Qry += "NULL, "
                _Qry += "?, "
                _Qry += "?, "
                _Qry += "?, "
                _Qry += "?, "
                _Qry += "?, "
                _Qry += "?, "
                ' This subquery fills the POC_PAYMENT column from the supplier's SUC_DELIVERY
                ' value and needs its own binding of the supplier code.
                _Qry += "(SELECT SUC_DELIVERY FROM SUPPLIER where su_code=?), "
                _Qry += "?, "
                _Qry += "?, "
                _Qry += "NULL, "
                _Qry += "NULL, "
                _Qry += "NULL, "
                _Qry += "NULL, "
                _Qry += "NULL, "
                _Qry += "NULL, "
                _Qry += "NULL, "
                _Qry += "NULL, "
                _Qry += "NULL, "
                _Qry += "'0.000', "
                _Qry += "'0.000', "
                _Qry += "?,"
                ' Dates are written with the invariant culture in dd/MM/yyyy and read back by
                ' TO_DATE with the same mask, so the thread culture cannot swap day and month.
                ' POD_VALIDUPTO takes ExpiryDate and POD_EDD takes ExpectedDate.
                _Qry += "TO_DATE ('" & _Detl.ExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                _Qry += "TO_DATE ('" & _Detl.ExpectedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')) "
                ' OleDb binds ? placeholders by position, so these eleven calls must keep this
                ' order: supplier, serial, PO number, user, financial year, store, delivery,
                ' supplier again for the subquery, remark, despatch, "HoCode".
                _Command.Parameters.Clear()
                AddTextParameter(_Command, _Detl.Supplier)
                AddTextParameter(_Command, Trim(_POSlnoObj.ToString()))
                AddTextParameter(_Command, Trim(_PONoObj.ToString))
                AddTextParameter(_Command, Trim(HttpContext.Current.Session.Item("UserCode")))
                AddTextParameter(_Command, Trim(New SettingsDAL().GetFinancialYear(Now.Date)))
                AddTextParameter(_Command, Trim(stcode))
                AddTextParameter(_Command, Trim(_Detl.Delivery))
                AddTextParameter(_Command, _Detl.Supplier)
                AddTextParameter(_Command, Trim(_Detl.Remark))
                AddTextParameter(_Command, Trim(_Detl.Despatch))
                AddTextParameter(_Command, Trim(HttpContext.Current.Session.Item("HoCode")))
                _Command.CommandText = _Qry
                _Command.ExecuteNonQuery()

                Dim _DalRate As New IndentPreparationDAL
                Dim _SupplierDS As DataTable
                ' The supplier code is embedded in the filter text with single quotes doubled, so
                ' a code containing an apostrophe still forms a valid literal. cr_rate from the
                ' first row becomes the header's PDN_EXRATE; it stays 0 when the row or value is
                ' missing.
                _SupplierDS = _DalRate.GetSupplier(" SUPPLIER.SU_CODE = '" & Replace(_Detl.Supplier, "'", "''") & "'", "", "", "")
                Dim crRate As Double = 0
                If _SupplierDS.Rows.Count > 0 Then
                    If Not IsDBNull(_SupplierDS.Rows(0).Item("cr_rate")) Then
                        crRate = _SupplierDS.Rows(0).Item("cr_rate")
                    End If
                End If


                ' Per-PO accumulators: _TotVat sums line tax and _TotPONet sums line net values,
                ' feeding PON_TAXAMT and PON_AMOUNT in the closing update.
                Dim _TotVat As Double = 0
                Dim _TotPONet As Double = 0
                ' An entry with no detail lines throws below, which rolls back this PO and every
                ' PO already written in the batch.
                If _Detl.DetailsList.Count > 0 Then

                    _Slno = 0
                    For Each _Parameter As IndentConversionDetailsDTO In _Detl.DetailsList
                        ' Quotation-derived values are reset per line, so a line without a
                        ' quotation row does not reuse the previous line's discount or quantities.
                        _DiscPer = 0
                        _Quotqty = 0
                        _QuotFreqty = 0
                        _Tax = 0
                        _DiscAmt = 0
                        ' Links the indent line to the new PO by stamping its PO number and serial
                        ' on it. The row is matched by the line's INCslno, item, store and
                        ' ITNslno.
                        _Qry = "update indentdetl set po_no =?,POC_SLNO=? where inc_slno =? and it_code =? and st_code =? and itn_slno =? "
                        _Command.Parameters.Clear()
                        AddTextParameter(_Command, Trim(_PONoObj.ToString))
                        AddTextParameter(_Command, Trim((_POSlnoObj.ToString())))
                        AddTextParameter(_Command, Trim(_Parameter.INCslno))
                        AddTextParameter(_Command, Trim(_Parameter.Item))
                        AddTextParameter(_Command, Trim(stcode))
                        AddTextParameter(_Command, Trim(_Parameter.ITNslno))
                        _Command.CommandText = _Qry
                        _Command.ExecuteNonQuery()

                        Dim _Tax_Ds As New DataTable
                        ' Only the first matching quotation row is used. Its discount percent,
                        ' quoted quantity and quoted free quantity drive the line figures, and its
                        ' TX_CODE overrides the line's own Tax. With no row, the line's Tax is
                        ' used and the quotation values are zero.
                        _Qry = "select QUN_DISPER ,QUN_QTY ,QUN_FREEQTY,TX_CODE,QUC_FRETYPE  FROM quotationdetl WHERE IT_CODE = ? and qu_no = ?  and quc_mhcode=?"
                        _Command.Parameters.Clear()
                        AddTextParameter(_Command, Trim(_Parameter.Item))
                        AddTextParameter(_Command, Trim(_Parameter.QuotationNum))
                        AddTextParameter(_Command, Trim(HttpContext.Current.Session.Item("HoCode")))
                        _Command.CommandText = _Qry
                        Using DS_Tax As OleDbDataReader = _Command.ExecuteReader
                            _Tax_Ds.Load(DS_Tax)
                        End Using
                        If Not IsNothing(_Tax_Ds) And _Tax_Ds.Rows.Count > 0 Then
                            If Not IsDBNull(_Tax_Ds.Rows(0).Item("QUN_DISPER")) Then
                                _DiscPer = _Tax_Ds.Rows(0).Item("QUN_DISPER")
                            Else
                                _DiscPer = 0
                            End If

                            If Not IsDBNull(_Tax_Ds.Rows(0).Item("QUN_QTY")) Then
                                _Quotqty = _Tax_Ds.Rows(0).Item("QUN_QTY")
                            Else
                                _Quotqty = 0
                            End If

                            If Not IsDBNull(_Tax_Ds.Rows(0).Item("QUN_FREEQTY")) Then
                                _QuotFreqty = _Tax_Ds.Rows(0).Item("QUN_FREEQTY")
                            Else
                                _QuotFreqty = 0
                            End If

                            If Not IsDBNull(_Tax_Ds.Rows(0).Item("TX_CODE")) Then
                                _Tax = _Tax_Ds.Rows(0).Item("TX_CODE")
                            Else
                                _Tax = _Parameter.Tax
                            End If
                        Else
                            _DiscPer = 0
                            _Quotqty = 0
                            _QuotFreqty = 0
                            _Tax = _Parameter.Tax
                        End If

                        _Net = 0
                        _VAT = 0


                        Dim _PurPer As Double = 0
                        Dim txcFocChg As String
                        Dim _Mrpper As Double = 0
                        ' An empty tax code skips the lookup and leaves both percentages at 0, so
                        ' the line falls into the MRP branch below with zero tax.
                        If _Tax <> "" Then
                            ' nvl supplies 0 for missing percentages and "Y" for a missing
                            ' free-quantity flag. A tax code absent from the tax table yields no
                            ' row, so Rows(0) throws and the whole batch rolls back.
                            _Qry = "select nvl(TXN_PURPER,0) TXN_PURPER, nvl(txn_mrpper,0) txn_mrpper, nvl(txc_freeqtytax,'Y') txc_freeqtytax from tax   where tx_code =  ?"
                            _Command.Parameters.Clear()
                            AddTextParameter(_Command, Trim(_Tax))
                            _Command.CommandText = _Qry
                            Dim _TaxDs As New DataTable
                            Using _TaxReader As OleDbDataReader = _Command.ExecuteReader
                                _TaxDs.Load(_TaxReader)
                            End Using
                            If Not IsDBNull(_TaxDs.Rows(0).Item("TXN_PURPER")) Then
                                _PurPer = _TaxDs.Rows(0).Item("TXN_PURPER")
                            Else
                                _PurPer = 0
                            End If

                            If Not IsDBNull(_TaxDs.Rows(0).Item("txn_mrpper")) Then
                                _Mrpper = _TaxDs.Rows(0).Item("txn_mrpper")
                            Else
                                _Mrpper = 0
                            End If

                            If Not IsDBNull(_TaxDs.Rows(0).Item("txc_freeqtytax")) Then
                                txcFocChg = _TaxDs.Rows(0).Item("txc_freeqtytax")
                            Else
                                txcFocChg = "N"
                            End If
                        End If

                        Dim _Purchase As String = ""
                        Dim _OrdrdQty As Double = 0, _ReceivedQty As Double = 0, _GrandFreeQty As Double = 0
                        ' The billed quantity depends on PurchaseType. "B" passes the pack
                        ' quantity times the strip quantity to RoundToNearestPackQty along with
                        ' the manual order. "P" passes the strip quantity alone, and "N" takes the
                        ' manual order as is. Any other type leaves the quantity at 0.
                        If _Parameter.PurchaseType = "B" Then
                            Dim TotalStripQty As Double = CDbl(_Parameter.PackQty) * CDbl(_Parameter.StripQty)

                            _ReceivedQty = RoundToNearestPackQty(TotalStripQty, CInt(_Parameter.OrderManual))
                        ElseIf _Parameter.PurchaseType = "P" Then
                            Dim TotalStripQty As String = _Parameter.StripQty
                            _ReceivedQty = RoundToNearestPackQty(TotalStripQty, CInt(_Parameter.OrderManual))

                        ElseIf _Parameter.PurchaseType = "N" Then
                            _ReceivedQty = _Parameter.OrderManual
                        End If

                        ' Free quantity defaults to the quoted free quantity and is scaled by how
                        ' much of the quoted quantity was ordered. Example: quoted 100 with 10
                        ' free and 250 ordered gives a ratio of 2.5, so 25 free.
                        _GrandFreeQty = _QuotFreqty

                        If _QuotFreqty > 0 And _Quotqty > 0 Then
                            Dim _RatioPer As Double = _ReceivedQty / _Quotqty
                            _GrandFreeQty = _RatioPer * _QuotFreqty
                        End If

                        ' The discount applies to the billed quantity only, not to free goods.
                        ' Example: rate 12, quantity 250 and 5 percent give 12 × 250 × 0.05 = 150.
                        If _DiscPer > 0 Then _DiscAmt = Val(_Parameter.Rate) * _ReceivedQty * (_DiscPer / 100)

                        _OrdrdQty = _ReceivedQty

                        Dim _VAtOnValue As Double = 0
                        _Value = 0

                        ' A positive purchase percentage taxes the purchase rate and records "N"
                        ' in POC_TAXONMRP; otherwise the MRP percentage taxes the original MRP and
                        ' records "Y". When the tax code's free-quantity flag is "Y", free goods
                        ' join the taxed quantity. Example: (250 + 25) × 12 = 3300, less 150
                        ' discount, at 5 percent gives 3150 × 0.05 = 157.5.
                        If _PurPer > 0 Then
                            _Purchase = "N"
                            If txcFocChg = "Y" Then
                                _OrdrdQty = _ReceivedQty + _GrandFreeQty
                            End If
                            _VAT = ((_OrdrdQty * Val(_Parameter.Rate)) - _DiscAmt) * _PurPer * 0.01
                            _VAtOnValue = _PurPer
                            _Value = _OrdrdQty * Val(_Parameter.Rate) - _DiscAmt
                        Else
                            _Purchase = "Y"
                            If txcFocChg = "Y" Then
                                _OrdrdQty = _ReceivedQty + _GrandFreeQty
                            End If
                            _VAT = ((_OrdrdQty * Val(_Parameter.OrgMRP)) - _DiscAmt) * _Mrpper * 0.01
                            _VAtOnValue = _Mrpper
                            _Value = _OrdrdQty * Val(_Parameter.OrgMRP) - _DiscAmt
                        End If
                        ' Bumps a tax with an odd number of hundredths up by 0.01. The fractional
                        ' part times 100 is taken to two decimals and, if odd, 0.01 is added and
                        ' the result formatted to two places. Example: 10.13 gives 13, which is
                        ' odd, so the tax becomes 10.14; 157.5 gives 50, which is even, so it
                        ' stays. FormatNumber skips digit grouping, so its string converts back to
                        ' Double without thousands separators.
                        If Math.Abs(_VAT - Fix(_VAT)) <> 0 Then
                            Dim _remainder As Double = Math.Abs(_VAT - Fix(_VAT))
                            _remainder = FormatNumber(_remainder * 100, 2, , , TriState.False)
                            If _remainder <> 0 Then
                                If _remainder Mod 2 <> 0 Then
                                    _VAT = FormatNumber(_VAT + 0.01, 2, , , TriState.False)
                                End If
                            End If

                        End If
                        Dim ds_item As New DataTable

                        Dim ITMQry As String = ""
                        Dim ITM_CGSTPer As Double = 0
                        Dim ITM_SGSTPer As Double = 0
                        Dim _ValueCS As Double = 0
                        Dim _ValueSC As Double = 0
                        Dim _TaxAmountCS As Double = 0
                        Dim _TaxAmountSC As Double = 0
                        Dim _SupTaxPer As Double = 0
                        Dim _TaxPer As Double = 0

                        ' GST figures are computed only for registered suppliers. For others every
                        ' GST field on the line stays 0, as it also does when the item has no
                        ' meddesc row.
                        If _GSTSupplier Then
                            ITMQry = "select nvl(ITN_CGSTPER,0) ITN_CGSTPER, nvl(ITN_SGSTPER,0) ITN_SGSTPER, nvl(ITN_STRIP,0) ITN_STRIP from meddesc where it_code=?"
                            _Command.Parameters.Clear()
                            AddTextParameter(_Command, Trim(_Parameter.Item))
                            _Command.CommandText = ITMQry

                            Using _ItemReader As OleDbDataReader = _Command.ExecuteReader
                                ds_item.Load(_ItemReader)
                            End Using
                            If ds_item.Rows.Count > 0 Then

                                ' For an IGST supplier the whole line tax goes to IGST. _TaxPer
                                ' carries the tax amount into PDN_IGSTAMT and the IGST total, and
                                ' _TaxAmountCS carries the rate percentage into PDN_IGSTPER.
                                If UCase(_Igst) = "Y" Then
                                    _TaxAmountCS = _VAtOnValue
                                    _TaxPer = _VAT
                                    _IGSTTot += _TaxPer
                                Else
                                    If Not IsDBNull(ds_item.Rows(0).Item("ITN_CGSTPER")) Then
                                        ITM_CGSTPer = Val(ds_item.Rows(0).Item("ITN_CGSTPER"))
                                    End If
                                    If Not IsDBNull(ds_item.Rows(0).Item("ITN_SGSTPER")) Then
                                        ITM_SGSTPer = Val(ds_item.Rows(0).Item("ITN_SGSTPER"))
                                    End If

                                    ' When only one of the item's CGST or SGST shares is set, the
                                    ' other becomes its complement to 100; for example, CGST 60
                                    ' with SGST 0 gives SGST 40. If both are 0, the CGST portion
                                    ' is 0 and the whole tax lands in SGST.
                                    If ITM_CGSTPer > 0 AndAlso ITM_SGSTPer <= 0 Then
                                        ITM_SGSTPer = 100 - ITM_CGSTPer
                                    ElseIf ITM_SGSTPer > 0 AndAlso ITM_CGSTPer <= 0 Then
                                        ITM_CGSTPer = 100 - ITM_SGSTPer
                                    End If

                                    ' The rate and the tax amount are both split by the CGST
                                    ' share. Example: rate 5 with CGST 50 gives 2.5 and 2.5 for
                                    ' PDN_CGSTPER and PDN_SGSTPER. A tax of 157.5 gives 78.75 for
                                    ' PDN_CGSTAMT and the remaining 78.75 for PDN_SGSTAMT, and
                                    ' both halves are added to the header totals.
                                    _ValueCS = _VAtOnValue * ITM_CGSTPer * 0.01
                                    _ValueSC = _VAtOnValue - _ValueCS

                                    _TaxAmountSC = _VAT * ITM_CGSTPer * 0.01
                                    _SupTaxPer = _VAT - _TaxAmountSC

                                    _CGSTTot += _TaxAmountSC
                                    _SGSTTot += _SupTaxPer
                                End If

                            End If

                        End If



                        ' The line net uses the billed quantity at the purchase rate, minus
                        ' discount, plus tax, even when the tax was computed on MRP. Example: 12 ×
                        ' 250 − 150 + 157.5 = 3007.5, stored as PDN_VALUE.
                        _TotVat += _VAT
                        _Net = Val(_Parameter.Rate) * _ReceivedQty - _DiscAmt + _VAT
                        _TotPONet += _Net
                        _Slno = _Slno + 1
                        ' Computed numbers are inlined as literals formatted with the invariant
                        ' culture, so the decimal separator is always a period. Every other value
                        ' is bound through the sixteen ? placeholders, in the order of the
                        ' AddTextParameter calls below.
                        _Qry = " INSERT INTO PORDDETL (IT_CODE, "
                        _Qry += "ITC_PURTYPE, "
                        _Qry += "PDN_QTY, "
                        _Qry += "ITC_FRETYPE, "
                        _Qry += "PDN_FREE, "
                        _Qry += "PDN_RATE, "
                        _Qry += "TX_CODE, "
                        _Qry += "PDN_DISPER, "
                        _Qry += "PDN_DISAMT, "
                        _Qry += "PDN_ORIGINALMRP, "
                        _Qry += "T_DLYDATE, "
                        _Qry += "PDN_VALUE, "
                        _Qry += "POC_SLNO, "
                        _Qry += "PDN_SUPQTY, "
                        _Qry += "POD_DATE, "
                        _Qry += "PO_NO, "
                        _Qry += "PDN_SUPFRQTY, "
                        _Qry += "POC_CANCEL, "
                        _Qry += "ITN_STRIP, "
                        _Qry += "PDN_TAXAMT, "
                        _Qry += "IN_NO, "
                        _Qry += "QU_NO, "
                        _Qry += "ST_CODE, "
                        _Qry += "PDC_QUOTDOCNO, "
                        _Qry += "PDN_MRP, "
                        _Qry += "PDN_ORDER, "
                        _Qry += "PDN_SPECIFICATION, "
                        _Qry += "PON_CESS, "
                        _Qry += "POC_MHCODE, "
                        _Qry += "PON_PACK, "
                        _Qry += "PON_TAXPER, "
                        _Qry += "PDN_IGSTAMT, "
                        _Qry += "PDN_IGSTPER, "
                        _Qry += "PDN_CGSTAMT, "
                        _Qry += "PDN_SGSTAMT, "
                        _Qry += "PDN_CGSTPER, "
                        _Qry += "PDN_SGSTPER, "
                        _Qry += "POC_TAXONMRP,POC_INCSLNO) "
                        _Qry += "VALUES (?, "
                        _Qry += "?, "
                        _Qry += "" & _ReceivedQty.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                        _Qry += "?, "
                        _Qry += "" & _GrandFreeQty.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                        _Qry += "?, "
                        _Qry += "?, "
                        _Qry += "" & _DiscPer.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                        _Qry += "" & _DiscAmt.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                        _Qry += "?, "
                        _Qry += "TO_DATE ('" & _Detl.ExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'), "
                        _Qry += "" & _Net.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                        _Qry += "?, "
                        _Qry += "'0.000', "
                        _Qry += "sysdate, "
                        _Qry += "?, "
                        _Qry += "'0.000', "
                        _Qry += "NULL, "
                        _Qry += "?, "
                        _Qry += "" & _VAT.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                        _Qry += "?, "
                        _Qry += "?, "
                        _Qry += "?, "
                        _Qry += "?, "
                        _Qry += "NULL, "
                        _Qry += "" & _Slno.ToString() & ", "
                        _Qry += "NULL, "
                        _Qry += "'0.000', "
                        _Qry += "?, "
                        _Qry += "?, "
                        ' PON_TAXPER records the purchase percentage, which is 0 for lines taxed
                        ' on MRP.
                        _Qry += "" & _PurPer.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                        _Qry += "             '" & _TaxPer.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', "
                        _Qry += "             '" & _TaxAmountCS.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', "
                        _Qry += "             '" & _TaxAmountSC.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', "
                        _Qry += "             '" & _SupTaxPer.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', "
                        _Qry += "             '" & _ValueCS.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', "
                        _Qry += "             '" & _ValueSC.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', "
                        _Qry += "'" & _Purchase & "',?) "
                        _Command.Parameters.Clear()
                        AddTextParameter(_Command, Trim(_Parameter.Item))
                        AddTextParameter(_Command, Trim(_Parameter.PurchaseType))
                        AddTextParameter(_Command, Trim(_Parameter.FreeType))
                        AddTextParameter(_Command, _Parameter.Rate.ToString(System.Globalization.CultureInfo.InvariantCulture))
                        AddTextParameter(_Command, Trim(_Tax))
                        AddTextParameter(_Command, _Parameter.OrgMRP.ToString(System.Globalization.CultureInfo.InvariantCulture))
                        AddTextParameter(_Command, Trim(_POSlnoObj.ToString()))
                        AddTextParameter(_Command, Trim(_PONoObj.ToString))
                        AddTextParameter(_Command, Trim(_Parameter.StripQty))
                        AddTextParameter(_Command, Trim(_Parameter.IndentNum))
                        AddTextParameter(_Command, Trim(_Parameter.QuotationNum))
                        AddTextParameter(_Command, Trim(stcode))
                        AddTextParameter(_Command, _Parameter.quc_slno)
                        AddTextParameter(_Command, Trim(HttpContext.Current.Session.Item("HoCode")))
                        AddTextParameter(_Command, Trim(_Parameter.PackQty))
                        AddTextParameter(_Command, Trim(_Parameter.INCslno))
                        _Command.CommandText = _Qry
                        _Command.ExecuteNonQuery()
                    Next
                Else
                    Throw New Exception("No item found while converting indent to purchase order")
                End If

                ' Writes the summed tax, net amount, cr_rate and GST totals onto the header,
                ' locating it by POC_SLNO alone, so that serial must match a single header.
                ' POC_IGSTBILL stores the supplier's IGST flag in upper case, and POC_GSTSUPPLIER
                ' stores "Y" or "N" from the registration check.
                _Qry = "update PORDMAST set PON_TAXAMT=" & _TotVat.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",PON_AMOUNT=" & _TotPONet.ToString(System.Globalization.CultureInfo.InvariantCulture) & ",PDN_EXRATE=" & crRate.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", POC_GSTSUPPLIER = '" & If(_GSTSupplier, "Y", "N") & "', PON_IGSTAMT = '" & _IGSTTot.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', PON_CGSTAMT = '" & _CGSTTot.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', PON_SGSTAMT = '" & _SGSTTot.ToString(System.Globalization.CultureInfo.InvariantCulture) & "', POC_IGSTBILL = ? where POC_SLNO=?"
                _Command.Parameters.Clear()
                AddTextParameter(_Command, UCase(_Igst))
                AddTextParameter(_Command, Trim(_POSlnoObj.ToString()))
                _Command.CommandText = _Qry
                _Command.ExecuteNonQuery()

            Next

            ' Deletions run only after every PO is written and share the transaction, so a failure
            ' here undoes the conversions too. Each deletion removes ORDERPREP rows for the item,
            ' supplier, store and indent number whose OR_DATE falls anywhere on OrdDate's calendar
            ' day, from 00:00:00 to 23:59:59.
            For Each _Parameter As IndentsToDelete In _IndentDeletionList
                _Qry = "DELETE FROM ORDERPREP WHERE IT_CODE = ? AND SU_CODE = ? AND ST_CODE = ? AND (OR_DATE between to_date('" & _Parameter.OrdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss' ) and to_date('" & _Parameter.OrdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss' ))  AND IN_NO = ?"
                _Command.Parameters.Clear()
                AddTextParameter(_Command, Trim(_Parameter.Item))
                AddTextParameter(_Command, _Parameter.Supplier)
                AddTextParameter(_Command, Trim(_Parameter.Store))
                AddTextParameter(_Command, Trim(_Parameter.IndentNum))
                _Command.CommandText = _Qry
                _Command.ExecuteNonQuery()
            Next
            ' The commit happens only after all entries and deletions succeed, so the batch is
            ' applied whole or not at all.
            _Trans.Commit()
            _Connection.Close()
            _Status = True
        Catch ex As Exception
            ' The log entry names the method and the current request's raw URL, and it is written
            ' before the rollback.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _Trans.Rollback()
            _Status = False
        Finally
            ' Disposing the connection also closes it when the Catch path left it open.
            _Command.Dispose()
            _Connection.Dispose()
        End Try

        Return _Status

    End Function

End Class
