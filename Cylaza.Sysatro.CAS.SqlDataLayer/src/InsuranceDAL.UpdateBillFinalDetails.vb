' Records, edits or cancels one bill's share of an insurance receipt collection in a single OLE DB
' transaction, then checks the receipt before committing. The mode argument picks the write: "A"
' inserts a Recpcollectiondetl row and adds its amounts to the receipt's Recpcollectionmast
' totals. "E" rewrites the row and moves the totals by the difference between the new amounts and
' the hid* ones, which the audit log records as the before state. "D" marks the row cancelled and
' takes its amounts back out, and both E and D write an Applog row. Afterwards the same
' transaction reads back the bill's remaining credit, the receipt balance against the money
' received, and the sum of live detail rows, and commits only when these checks pass. Statements
' are built as text, with quotes doubled mostly through SqlText, and the acting user comes from
' the web session.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.OracleClient

Partial Public Class InsuranceDAL

#Region "Insurance Payment-Bill and Receipts sub Grid"

    ''' <summary>
    ''' The result is an Object. In mode "A" it is the serial computed below, and after a commit in
    ''' any other mode it is True. A failed check gives a message string, and a caught exception
    ''' gives Nothing, so callers must tell these apart by type or value.
    ''' </summary>
    Public Function UpdateBillFinalDetails(ByVal billDto As ReceiptBillDetailsDto, ByVal mode As String)
        Dim command As New OleDbCommand
        Dim pvtnConn As New OleDbConnection
        Dim pvtnTrans As OleDbTransaction
        Dim pvtnConn1 As New OleDbConnection
        Dim appset As New AppSettings
        Dim SQLQuery As String = ""
        Dim tblAmt As New DataTable
        Dim tblAdapt As New OleDbDataAdapter
        Dim ds As New DataSet
        Dim ds1 As New DataSet
        Dim rcnSlno As Integer
        Dim rcd_sl As String = ""
        Dim emparateStr As String = ""
        '
        pvtnConn.ConnectionString = appset.GetConnectionString
        ' Opened before the Try, so a failed Open goes up to the caller unlogged. From here on,
        ' every statement runs through this one command and so inside pvtnTrans, which lets the
        ' checks further down read the rows just written.
        pvtnConn.Open()
        command.Connection = pvtnConn
        pvtnTrans = pvtnConn.BeginTransaction
        command.Transaction = pvtnTrans
        '
        Try
            If mode = "A" Then
                ' Nvl turns the Max of a receipt with no detail rows into 0, so the first row gets
                ' 1, and existing rows 1 to 4 give 5. An aggregate without Group By returns one
                ' row, so the first branch below is the one normally taken.
                SQLQuery = "Select Nvl(Max(Rcn_Sl),0)+1 Rcn_Sl From Recpcollectiondetl " & _
                           "Where Rcc_Slno = '" & SqlText(billDto.RecieptSlno) & "' "
                ds.Clear()
                command.CommandText = SQLQuery
                ' Filling through the shared command keeps this query on the open transaction.
                tblAdapt.SelectCommand = command
                tblAdapt.Fill(ds, "MaxSl")
                If ds.Tables("MaxSl").Rows.Count > 0 Then
                    rcnSlno = IIf(IsDBNull(ds.Tables("MaxSl").Rows(0).Item("Rcn_Sl")), 0, ds.Tables("MaxSl").Rows(0).Item("Rcn_Sl"))
                Else
                    rcnSlno = 1
                End If

                ' Values below are matched to this list by position. Editdate goes to Rcd_Date,
                ' BillSLNO to Moduleslno, UserCode to Ou_Code and CounterCode to Cn_Code, and
                ' ReciepNo is written again as Billno. Ip_No is NULL, Rcc_Cancel is 'N' and
                ' Rcc_Type is 'W', the session user goes to Us_Code, and the current time goes to
                ' both Rcd_Entereddate and Rcd_Editdate.
                SQLQuery = "Insert Into Recpcollectiondetl (Rcc_Slno,Modules,Rcn_Sl,Rc_No,Rcd_Date, "

                SQLQuery = SQLQuery & " Moduleslno,Ou_Code,Cn_Code,Rcn_Amount,Rcn_Disput,Pt_No,Ip_No,Ptc_Ptname, " & _
                           " Rcc_Cancel,Billno,Billdate,Rdn_Discount,Rcd_Entereddate,Rcc_Type, " & _
                           " Rcn_Pendamt,Rcn_Extamt,Rcc_Remarks,Rcc_Claimno,Rcc_Claimstatus, " & _
                           " Rjc_Code,Us_Code,Rjc_Reason,Rcd_Editdate) "

                ' Amounts pass through Val, which reads leading digits and stops at the first
                ' other character: "1500" gives 1500, "" gives 0 and "1,500" gives 1.
                SQLQuery = SQLQuery & " Values ('" & SqlText(billDto.RecieptSlno) & "','" & SqlText(billDto.Modules) & "'," & Val(billDto.Rcn_Sl) & ",'" & SqlText(billDto.ReciepNo) & "'"
                ' An Editdate equal to Nothing, its type's default, is written as '', which Oracle
                ' stores as NULL.
                If billDto.Editdate = Nothing Then
                    SQLQuery = SQLQuery & ",'',"
                Else
                    ' The .NET pattern and the Oracle mask agree field for field on a 12-hour
                    ' clock with a marker, and invariant culture keeps the marker as AM or PM, so
                    ' 14:15:00 is sent as 02:15:00 PM.
                    SQLQuery = SQLQuery & " ,to_date('" & billDto.Editdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),"
                End If
                ' Rcn_Amount holds the paid amount net of the extra: paidamt 1000 with ExtraAmount
                ' 100 stores 900, and the 100 goes to Rcn_Extamt. Arithmetic binds tighter than &,
                ' so the subtraction is done before the text is joined.
                SQLQuery = SQLQuery & "'" & SqlText(billDto.BillSLNO) & "','" & _
                           SqlText(billDto.UserCode) & "','" & SqlText(billDto.CounterCode) & "'," & _
                           Val(billDto.paidamt) - Val(billDto.ExtraAmount) & ", "
                ' PatientName, like Remarks and rejreason below, is quote-doubled with Replace
                ' directly rather than through SqlText, so a Nothing there throws and the method
                ' ends in the Catch with Nothing.
                SQLQuery = SQLQuery & "" & Val(billDto.WriteOff) & ",'" & SqlText(billDto.PatientNo) & "',NULL,'" & billDto.PatientName.Replace("'", "''") & "','N','" & SqlText(billDto.ReciepNo) & "',to_date('" & billDto.BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "

                SQLQuery = SQLQuery & "" & Val(billDto.Discount) & ",To_Date('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'), "
                SQLQuery = SQLQuery & "'W'," & Val(billDto.RejectedAmount) & "," & _
                          Val(billDto.ExtraAmount) & ", "

                ' On insert, rejcatCode is trimmed and upper-cased before it is stored.
                SQLQuery = SQLQuery & "'" & billDto.Remarks.Replace("'", "''") & "','" & SqlText(billDto.ClaimNo) & "','" & SqlText(billDto.claimstatus) & "','" & _
                          SqlText(billDto.rejcatCode.Trim.ToUpper) & "', "
                SQLQuery = SQLQuery & "'" & HttpContext.Current.Session("UserCode").ToString.Trim & "','" & _
                          billDto.rejreason.Replace("'", "''") & "', "
                SQLQuery = SQLQuery & "To_Date('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'))"

                command.CommandText = SQLQuery
                command.ExecuteNonQuery()

                ' Adds this row to the receipt totals, with Nvl counting a NULL total as 0. With
                ' paidamt 1000, ExtraAmount 100, invBalanamt 50, WriteOff 20 and Discount 10:
                ' Rcn_Balamt drops by 100 and Rcn_Amount rises by 900. Rcn_Etcamt rises by 100,
                ' Rcd_Pendamt by 50, Rcn_Disput by 20 and Rcn_Discount by 10.
                SQLQuery = "Update Recpcollectionmast Set Rcn_Balamt = Nvl(Rcn_Balamt,0) - " & _
                            Val(billDto.ExtraAmount) & ", " & _
                           "Rcn_Amount = Nvl(Rcn_Amount,0) + " & Val(billDto.paidamt) - Val(billDto.ExtraAmount) & ", " & _
                           "Rcn_Etcamt = Nvl(Rcn_Etcamt,0) + " & Val(billDto.ExtraAmount) & ", " & _
                           "Rcd_Pendamt = Nvl(Rcd_Pendamt,0) + " & Val(billDto.invBalanamt) & ", " & _
                           "Rcn_Disput = Nvl(Rcn_Disput,0) + " & Val(billDto.WriteOff) & ", " & _
                           "Rcn_Discount = Nvl(Rcn_Discount,0) + " & Val(billDto.Discount) & " " & _
                           "Where Rcc_Slno = '" & SqlText(billDto.RecieptSlno) & "'"
                command.CommandText = SQLQuery
                command.ExecuteNonQuery()
                ' Only the computed serial is returned; the row above was inserted with
                ' billDto.Rcn_Sl. Because the result is non-empty, it is kept at the end instead
                ' of being turned into True.
                UpdateBillFinalDetails = rcnSlno
            ElseIf mode = "E" Then
                ' Edit mode rewrites the detail row matched by receipt, bill serial, module and
                ' Rcn_Sl, with Rcn_Sl compared as quoted text here.
                SQLQuery = "Update Recpcollectiondetl "
                SQLQuery = SQLQuery & "  Set Rcc_Remarks = '" & billDto.Remarks.Replace("'", "''") & "',"

                ' The amount columns are rewritten only when paid, write-off or discount differ
                ' from their hid* counterparts after Val. "1000" against "1000.00" counts as no
                ' change, while a discount going from 0 to 50 rewrites all five columns, including
                ' Rcn_Pendamt and Rcn_Extamt. A change in only the extra or rejected amount leaves
                ' those columns as they were.
                If (Val(billDto.paidamt) <> Val(billDto.hidPaidamt)) Or (Val(billDto.WriteOff) <> Val(billDto.hidWriteOff)) _
                Or (Val(billDto.Discount) <> Val(billDto.hidDiscount)) Then
                    SQLQuery = SQLQuery & "Rcn_Amount = " & Val(billDto.paidamt) - Val(billDto.ExtraAmount) & ", " & _
                                          "Rcn_Disput = " & Val(billDto.WriteOff) & "," & _
                                          "Rcn_Pendamt = " & Val(billDto.RejectedAmount) & ", " & _
                                          "Rcn_Extamt = " & Val(billDto.ExtraAmount) & "," & _
                                          "Rdn_Discount = " & Val(billDto.Discount) & ", "
                End If
                ' Claim number, rejection code and reason, the editing user and the edit time are
                ' written on every edit. Here rejcatCode goes in as given, without the trim and
                ' upper-casing used on insert.
                SQLQuery = SQLQuery & "Rcc_Claimno = '" & SqlText(billDto.ClaimNo) & "'," & _
                                      "Rjc_Code = '" & SqlText(billDto.rejcatCode) & "', Rjc_Reason = '" & billDto.rejreason.Replace("'", "''") & "', " & _
                                      "Us_Codeedit = '" & HttpContext.Current.Session("UserCode").ToString.Trim & "', " & _
                                      "Rcd_Editdate = To_Date('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & _
                                      "','dd/MM/yyyy hh:mi:ss AM') " & _
                                      "Where Rcc_Slno = '" & SqlText(billDto.RecieptSlno) & "' " & _
                                      "And Moduleslno = '" & SqlText(billDto.BillSLNO) & "' " & _
                                      "And Modules = '" & SqlText(billDto.Modules) & "' " & _
                                      "And Rcn_Sl = '" & SqlText(billDto.Rcn_Sl) & "'"

                command.CommandText = SQLQuery
                command.ExecuteNonQuery()

                ' Audit row for the edit: module 'IN', action 'E', and Apc_Type 'BILL SETTLEMENT
                ' EDIT'. Apc_Before is built from Modules, the receipt serial and the hid*
                ' amounts, and Apc_After from the new amounts, each tagged PA, WO, RJ, EA and DA.
                ' A paid amount raised from 1000 to 1200 logs PA:1000 before and PA:1200 after.
                ' Us_Code is the session user and Created_Us_Code is billDto.UserCode.
                SQLQuery = "Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, " & _
                           "Apc_Before,Apc_Action,Apc_After,Us_Code,Created_Us_Code) "

                SQLQuery = SQLQuery & "Values('IN',To_Date('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                SQLQuery = SQLQuery & "'" & SqlText(billDto.RecieptSlno) & "' "

                ' Apd_Docdate follows the same rule as Rcd_Date on insert: a default Editdate
                ' gives ''.
                If billDto.Editdate = Nothing Then
                    SQLQuery = SQLQuery & ",''"
                Else
                    SQLQuery = SQLQuery & " ,to_date('" & billDto.Editdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM') "
                End If

                SQLQuery = SQLQuery & ",'BILL SETTLEMENT EDIT', '" & SqlText(billDto.Modules) & "/" & SqlText(billDto.RecieptSlno) & "/PA:" & _
                                       SqlText(billDto.hidPaidamt) & "/WO:" & SqlText(billDto.hidWriteOff) & "/RJ:" & SqlText(billDto.hidRejAmt) & _
                                       "/EA:" & SqlText(billDto.hidExtraAmt) & "/DA:" & SqlText(billDto.hidDiscount) & "', "

                SQLQuery = SQLQuery & "'E','PA:" & SqlText(billDto.paidamt) & "/WO:" & SqlText(billDto.WriteOff) & _
                                       "/RJ:" & SqlText(billDto.RejectedAmount) & "/EA:" & SqlText(billDto.ExtraAmount) & _
                                       "/DA:" & SqlText(billDto.Discount) & "', "
                SQLQuery = SQLQuery & "'" & HttpContext.Current.Session("UserCode").ToString.Trim & "','" & SqlText(billDto.UserCode) & "')"


                command.CommandText = SQLQuery
                command.ExecuteNonQuery()

                ' Applies only the change to the receipt totals. With hidPaidamt 1000 and paidamt
                ' 1200, Rcn_Balamt moves by 1000 - 1200 = -200. With ExtraAmount 100 and hidRcnAmt
                ' 900, Rcn_Amount moves by 1200 - 100 - 900 = 200. Each other total moves by its
                ' new value minus its hid value, and Rcd_Pendamt uses invBalanamt minus hidRejAmt.
                SQLQuery = "Update Recpcollectionmast Set Rcn_Balamt = Nvl(Rcn_Balamt,0) + " & _
                          Val(billDto.hidPaidamt) - Val(billDto.paidamt) & ", " & _
                          "Rcn_Amount = Nvl(Rcn_Amount,0) + " & Val(billDto.paidamt) - Val(billDto.ExtraAmount) - Val(billDto.hidRcnAmt) & ", " & _
                          "Rcn_Etcamt = Nvl(Rcn_Etcamt,0) + " & Val(billDto.ExtraAmount) - Val(billDto.hidExtraAmt) & ", " & _
                          "Rcd_Pendamt = Nvl(Rcd_Pendamt,0) + " & Val(billDto.invBalanamt) - Val(billDto.hidRejAmt) & ", " & _
                          "Rcn_Disput = Nvl(Rcn_Disput,0) + " & Val(billDto.WriteOff) - Val(billDto.hidWriteOff) & ", " & _
                                                  "Rcn_Discount = Nvl(Rcn_Discount,0) + " & Val(billDto.Discount) - Val(billDto.hidDiscount) & " " & _
                          "Where Rcc_Slno = '" & SqlText(billDto.RecieptSlno) & "'"
                command.CommandText = SQLQuery
                command.ExecuteNonQuery()

            ElseIf mode = "D" Then
                ' Delete mode cancels the row rather than removing it: Rcc_Cancel becomes 'C' and
                ' the remark goes to Rcc_Cancelremark. The row is matched by hidModSlNo, while the
                ' credit query and the Transblcklog delete further down use BillSLNO.
                SQLQuery = "Update Recpcollectiondetl Set Rcc_Cancel = 'C'," & _
                               "Us_Codeedit = '" & HttpContext.Current.Session("UserCode").ToString.Trim & "', " & _
                               "Rcd_Editdate = To_Date('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & _
                               "','dd/MM/yyyy hh:mi:ss AM'), " & _
                               "Rcc_Cancelremark = '" & billDto.Remarks.Replace("'", "''") & "' " & _
                               "Where Rcc_Slno = '" & SqlText(billDto.RecieptSlno) & "' " & _
                               "And Moduleslno = '" & SqlText(billDto.hidModSlNo) & "' " & _
                               "And Modules = '" & SqlText(billDto.Modules) & "' " & _
                               "And Rcn_Sl = '" & SqlText(billDto.Rcn_Sl) & "'"
                command.CommandText = SQLQuery
                command.ExecuteNonQuery()

                ' Takes the row's amounts back out of the receipt totals. Paidamt 1000 with
                ' ExtraAmount 100 raises Rcn_Balamt by 1000 and lowers Rcn_Amount by 900 and
                ' Rcn_Etcamt by 100. Rcd_Pendamt, Rcn_Discount and Rcn_Disput drop by invBalanamt,
                ' Discount and WriteOff.
                SQLQuery = "Update Recpcollectionmast Set Rcn_Balamt = Nvl(Rcn_Balamt,0) + " & _
                           Val(billDto.paidamt) & "," & _
                           "Rcn_Amount = Nvl(Rcn_Amount,0) - " & Val(billDto.paidamt) - Val(billDto.ExtraAmount) & "," & _
                           "Rcn_Etcamt = Nvl(Rcn_Etcamt,0) - " & Val(billDto.ExtraAmount) & "," & _
                           "Rcd_Pendamt = Nvl(Rcd_Pendamt,0) - " & Val(billDto.invBalanamt) & ", " & _
                           "Rcn_Discount = Nvl(Rcn_Discount,0) - " & Val(billDto.Discount) & ", " & _
                           "Rcn_Disput = Nvl(Rcn_Disput,0) - " & Val(billDto.WriteOff) & " " & _
                           "Where Rcc_Slno = '" & SqlText(billDto.RecieptSlno) & "'"
                command.CommandText = SQLQuery
                command.ExecuteNonQuery()

                ' Audit row for the cancellation: module 'IS', both dates from the database clock
                ' and the module in APC_TYPE. APC_BEFORE gets 'Delete ' plus the receipt serial,
                ' the action is 'D', APC_MHCODE gets the session HoCode and APC_MACHINE gets
                ' billDto.IPNo. The remaining text columns get ''.
                SQLQuery = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO ,  "

                SQLQuery = SQLQuery & "US_CODE , APC_REASON , CREATED_US_CODE , APC_MHCODE,APC_MACHINE ) VALUES ( 'IS' , SYSDATE , '" & SqlText(billDto.RecieptSlno) & "' , "

                SQLQuery = SQLQuery & " SYSDATE ,'" & SqlText(billDto.Modules) & "' , "

                SQLQuery = SQLQuery & " 'Delete " & SqlText(billDto.RecieptSlno) & "'  ,'D', '' , '' , "

                SQLQuery = SQLQuery & " '" & HttpContext.Current.Session("UserCode").ToString.Trim & "', '' , '' ,"
                SQLQuery = SQLQuery & " '" & HttpContext.Current.Session("HoCode").ToString.Trim & "','" & SqlText(billDto.IPNo) & "' )  "
                command.CommandText = SQLQuery
                command.ExecuteNonQuery()

            End If

            Dim cacuAmt As Object
            ds.Clear()

            If billDto.Modules = "BIL" Then
                emparateStr = "BL"
            ElseIf billDto.Modules = "PBL" Then
                emparateStr = "PH"
            ElseIf billDto.Modules = "OPC" Then
                emparateStr = "OP"
            ElseIf billDto.Modules = "OPR" Then
                emparateStr = "OB"
            ElseIf billDto.Modules = "IPC" Then
                emparateStr = "IP"
            End If


            ' Reads what the bill still carries as credit after this write, for the customer given
            ' as UserCode. For BIL this is Bmn_Credit plus Rpn_Ptpayable less Bmn_Outcoll, minus
            ' each uncancelled refund's Bmn_Rtcredit. Cancelled bills and refunds are left out,
            ' and the (+) outer joins keep bills that have no insurance rows.
            If billDto.Modules = "BIL" Then
                SQLQuery = " Select Nvl(Sum(Credit),0) Credit From ( " & _
                               " Select (Nvl(Bmn_Credit,0)+Nvl(Rpn_Ptpayable,0))-Nvl(Bmn_Outcoll,0) Credit " & _
                               " From Billmast,Patinsurance,Insurancemaster " & _
                               " Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                               " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                               " And Nvl(Bmc_Cancel,'N') = 'N' And Bmc_Slno = '" & SqlText(billDto.BillSLNO) & "' " & _
                               " And Billmast.Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " Union All " & _
                               " Select Nvl(Refundbillmast.Bmn_Rtcredit,0) * -1 Credit " & _
                               " From Billmast,Patinsurance,Insurancemaster,Refundbillmast " & _
                               " Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                               " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                               " And Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno " & _
                               " And Nvl(Bmc_Cancel,'N') = 'N' And Nvl(Rfc_Cancel,'N') = 'N' " & _
                               " And Billmast.Bmc_Slno = '" & SqlText(billDto.BillSLNO) & "' " & _
                               " And Billmast.Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " And Refundbillmast.Rfc_Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " )"
            ElseIf billDto.Modules = "PBL" Then
                ' PBL has no refund branch and returns one row per matching bill. If Bmn_Mretamt
                ' or Bmn_Outcoll is NULL, their sum is NULL and Nvl counts the whole deduction as
                ' 0.
                SQLQuery = " Select ((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) - Nvl((Bmn_Mretamt + Bmn_Outcoll),0)) Credit " & _
                               " From Pbillmast,Patinsurance,Insurancemaster " & _
                               " Where Pbillmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                               " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                               " And Nvl(Bmc_Cancel,'N') = 'N' And Bmc_Slno = '" & SqlText(billDto.BillSLNO) & "' " & _
                               " And Pbillmast.Cu_Code = '" & SqlText(billDto.UserCode) & "'"
            ElseIf billDto.Modules = "OPC" Then
                SQLQuery = " Select Nvl(Sum(Credit),0) Credit From ( " & _
                               " Select Nvl(Opn_Credit,0)- Nvl(Opn_Crrecvd,0) Credit " & _
                               " From Opbillmast,Patinsurance,Insurancemaster " & _
                               " Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                               " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                               " And Nvl(Opn_Cancel,'N') = 'N' And Opc_Slno = '" & SqlText(billDto.BillSLNO) & "' " & _
                               " And Opbillmast.Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " Union All " & _
                               " Select Nvl(Ron_Credit,0) * -1 Credit " & _
                               " From Opbillmast,Patinsurance,Insurancemaster,Opbillrefundmast " & _
                               " Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                               " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                               " And Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno " & _
                               " And Nvl(Opn_Cancel,'N') = 'N' And Nvl(Roc_Cancel,'N') = 'N' " & _
                               " And Opbillmast.Opc_Slno = '" & SqlText(billDto.BillSLNO) & "' " & _
                               " And Opbillmast.Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " )"
            ElseIf billDto.Modules = "IPC" Then
                ' In-patient bills reach the insurance tables through Ipadmiss, and the refund
                ' branch also requires Iprefundmast.Cu_Code to match.
                SQLQuery = " Select Nvl(Sum(Credit),0) Credit From ( " & _
                               " Select Nvl(Dmn_Credit,0) - Nvl(Dmn_Crrecvd,0) Credit " & _
                               " From Disbillmast,Ipadmiss,Patinsurance,Insurancemaster " & _
                               " Where Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                               " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                               " And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                               " And Nvl(Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Slno = '" & SqlText(billDto.BillSLNO) & "' " & _
                               " And Disbillmast.Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " Union All " & _
                               " Select Nvl(Rin_Credit,0) * -1 Credit " & _
                               " From Disbillmast,Ipadmiss,Patinsurance,Insurancemaster,Iprefundmast " & _
                               " Where Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                               " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                               " And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                               " And Disbillmast.Dmc_Slno = Iprefundmast.Dmc_Slno " & _
                               " And Nvl(Dmc_Cancel,'N') = 'N' And Nvl(Ric_Cancel,'N') = 'N' " & _
                               " And Disbillmast.Dmc_Slno = '" & SqlText(billDto.BillSLNO) & "' " & _
                               " And Iprefundmast.Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " And Disbillmast.Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " )"
            ElseIf billDto.Modules = "OPR" Then
                SQLQuery = " Select Nvl(Sum(Credit),0) Credit From ( " & _
                               " Select (Nvl(Rpn_Credit,0) + Nvl(Rpn_Ptpayable,0)) - Nvl(Rpn_Outcoll,0) Credit " & _
                               " From Receiptmast,Patinsurance,Insurancemaster " & _
                               " Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                               " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                               " And Nvl(Rpc_Cancel,'N') = 'N' And Rpc_Slno = '" & SqlText(billDto.BillSLNO) & "' " & _
                               " And Receiptmast.Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " Union All " & _
                               " Select Nvl(Rpn_Rtcredit,0) * -1 Credit " & _
                               " From Receiptmast,Patinsurance,Insurancemaster,Refundreceiptmast " & _
                               " Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                               " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                               " And Receiptmast.Rpc_Slno = Refundreceiptmast.Rpc_Slno " & _
                               " And Nvl(Rpc_Cancel,'N') = 'N' And Nvl(Rfc_Cancel,'N') = 'N' " & _
                               " And Receiptmast.Rpc_Slno = '" & SqlText(billDto.BillSLNO) & "' " & _
                               " And Receiptmast.Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " And Refundreceiptmast.Rfc_Cu_Code = '" & SqlText(billDto.UserCode) & "' " & _
                               " )"
            End If

            command.CommandText = SQLQuery
            ' Read with a DataReader on the same command, which still carries the transaction.
            Using billReader As OleDbDataReader = command.ExecuteReader()
                tblAmt.Load(billReader)
            End Using


            If tblAmt.Rows.Count > 0 Then
                ' A NULL Credit ends up as 0, because DBNull.ToString gives an empty string and
                ' Val of that is 0; no row at all also gives 0.
                cacuAmt = Val(IIf(IsDBNull(tblAmt.Rows(0).Item("Credit").ToString), 0, tblAmt.Rows(0).Item("Credit").ToString))
            Else
                cacuAmt = 0
            End If

            ' Example for BIL: Bmn_Credit 5000, Rpn_Ptpayable 0 and Bmn_Outcoll 4000 give 1000. An
            ' uncancelled refund with Bmn_Rtcredit 1500 adds -1500, so the sum is -500 and
            ' everything written in this call is rolled back with a message. A credit of exactly 0
            ' passes.
            If cacuAmt < 0 Then
                pvtnTrans.Rollback()
                UpdateBillFinalDetails = " Paid amount mismatch found.."
                Exit Function
            End If

            Dim tblBalance As New DataTable
            ' Runs after this call's master update in the same transaction, so it sees the new
            ' totals. Balance is Rcn_Balamt. Rcn_Amount here is the sum of Rcn_Cash, Rcn_Chk,
            ' Rcn_Dd, Rcn_Card and Rcn_Neft less the four Rfn_ columns. A cancelled receipt yields
            ' no row.
            SQLQuery = " Select Nvl(Rcn_Balamt,0) Balance," & _
                       "(Nvl(Rcn_Cash,0) + Nvl(Rcn_Chk,0) + Nvl(Rcn_Dd,0) + Nvl(Rcn_Card,0) + Nvl(Rcn_Neft,0)) - " & _
                       " (Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0)) Rcn_Amount," & _
                       "Rcc_Finish " & _
                       " From Recpcollectionmast " & _
                       " Where Rcc_Slno = '" & SqlText(billDto.RecieptSlno) & "' And Nvl(Rcc_Cancel,'N') = 'N'"
            command.CommandText = SQLQuery
            Using balanreader As OleDbDataReader = command.ExecuteReader()
                tblBalance.Load(balanreader)
            End Using
            Dim balaAmount As Object
            Dim recAmt As Object
            Dim finishStatus As String
            If tblBalance.Rows.Count > 0 Then
                balaAmount = Val(IIf(IsDBNull(tblBalance.Rows(0).Item("Balance").ToString), 0, tblBalance.Rows(0).Item("Balance").ToString))
                finishStatus = IIf(IsDBNull(tblBalance.Rows(0).Item("Rcc_Finish").ToString), "", tblBalance.Rows(0).Item("Rcc_Finish").ToString)
                recAmt = Val(IIf(IsDBNull(tblBalance.Rows(0).Item("Rcn_Amount").ToString), 0, tblBalance.Rows(0).Item("Rcn_Amount").ToString))
            Else
                ' This and the checks that follow return their message before Commit is reached,
                ' unlike the credit check above, which rolls back explicitly.
                UpdateBillFinalDetails = "Receipt Details Not Found.."
                Exit Function
            End If

            ' Example: Rcn_Cash 8000 and Rcn_Chk 2000 with no refunds give 10000 received, so a
            ' balance of 10500 is reported as a mismatch.
            If balaAmount > recAmt Then
                UpdateBillFinalDetails = "Balance amount mismatch found.."
                Exit Function
            End If

            ' A balance pushed below zero is rejected. For example, a balance of 100 before an
            ' edit that raises paidamt from 1000 to 1200 becomes 100 - 200 = -100.
            If balaAmount < 0 Then
                UpdateBillFinalDetails = "Not enough balance found.."
                Exit Function
            End If


            ' Rcc_Finish 'F' rejects the change. The check comes after the write, so it applies to
            ' all three modes.
            If finishStatus = "F" Then
                UpdateBillFinalDetails = "Final settlement done for the receipt.."
                Exit Function
            End If

            ' Stamps the receipt's current balance on the detail row, matching Rcn_Sl as a number
            ' here; in mode D this is the row just cancelled.
            SQLQuery = "Update Recpcollectiondetl Set Rcn_Balance = " & Val(balaAmount) & "  Where Rcc_Slno = '" & SqlText(billDto.RecieptSlno) & "' " & _
                       "And Rcn_Sl = " & Val(billDto.Rcn_Sl)

            command.CommandText = SQLQuery
            command.ExecuteNonQuery()

            '  Checking final settlement Amount Mismatch
            Dim dtFinAmt As New DataTable
            Dim finAmt As Double = 0

            ' Sums amount plus extra over uncancelled detail rows; with none, Sum is NULL and
            ' becomes 0 below. The total may not exceed the money received: rows of 4000 with 500
            ' extra and 6000 give 10500, which fails against 10000 received.
            SQLQuery = "Select Sum(Nvl(Rcn_Amount,0) + Nvl(Rcn_Extamt,0)) Coll " & _
                       " From Recpcollectiondetl " & _
                       " Where Nvl(Rcc_Cancel,'N') = 'N' " & _
                       " And Rcc_Slno = '" & SqlText(billDto.RecieptSlno) & "'"
            command.CommandText = SQLQuery
            Using dnFinAmt As OleDbDataReader = command.ExecuteReader()
                dtFinAmt.Load(dnFinAmt)
            End Using

            If dtFinAmt.Rows.Count > 0 Then
                finAmt = Val(IIf(IsDBNull(dtFinAmt.Rows(0).Item("Coll")), 0, dtFinAmt.Rows(0).Item("Coll")))
            Else
                UpdateBillFinalDetails = "Details not found against the receipt.."
                Exit Function
            End If
            If finAmt > recAmt Then
                UpdateBillFinalDetails = "Detail amount mismatch found.."
                Exit Function
            End If


            If mode = "D" Then
                ' On cancellation, clears this bill's Transblcklog entries under module 'WM'. The
                ' screen value is 'S' joined to the module by Oracle's ||, so BIL gives 'SBIL'.
                SQLQuery = "Delete From Transblcklog Where Trc_Module = 'WM' And Trc_Screen = 'S'||'" & SqlText(billDto.Modules) & "'" & " And Trc_Pkslno = '" & SqlText(billDto.BillSLNO) & "'"
                command.CommandText = SQLQuery
                command.ExecuteNonQuery()
            End If

            ' Reached only when every check above passed.
            pvtnTrans.Commit()
            pvtnConn.Close()

            ' Modes other than "A" never set the result before this point, so success reads as
            ' True, while mode A keeps its serial.
            If UpdateBillFinalDetails Is Nothing OrElse UpdateBillFinalDetails.ToString() = "" Then
                UpdateBillFinalDetails = True
            Else
                UpdateBillFinalDetails = UpdateBillFinalDetails
            End If
        Catch ex As Exception
            ' Logs the class, method, message and request URL through AppSettings, and reports the
            ' failure to the caller as Nothing.
            appset.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                            Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                            " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                            Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            UpdateBillFinalDetails = Nothing
        Finally
            ' Runs on every path, the early returns included.
            command.Dispose()
            pvtnConn.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal: a'b becomes a''b, and
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function

End Class
