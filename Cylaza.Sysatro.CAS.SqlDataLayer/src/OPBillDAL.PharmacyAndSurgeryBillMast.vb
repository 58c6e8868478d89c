' Reads outpatient billing data for one visit from an Oracle database over OLE DB and returns each
' result as a DataTable. Pharmacy bill headers come back net of their returns, surgery headers are
' a union of two filters switched by mode, and surgery detail lines are fetched for one surgery
' serial. Each public method opens its own connection, builds its SQL by concatenation, and adds
' positional parameters in the same order as the "?" marks they fill. On any exception a method
' logs it and returns its table as it stands. The private helper expands a comma-separated code
' list into IN-clause placeholders and parameters.
Imports FentaVo.Mediware.CAS.CoreLayer
Imports System.Data.OleDb

Partial Public Class OPBillDAL

    ''' <summary>
    ''' Returns the open, non-cancelled pharmacy bill headers of type 'O' for a visit and patient.
    ''' Net, payable, credit, tax and cess columns have the totals of matching non-cancelled returns
    ''' subtracted. Mode "S" takes bills that have detail lines with no Opc_Slno and limits them to
    ''' the given doctor codes. Any other mode takes bills whose detail lines carry the given
    ''' opcslno and does not filter by doctor.
    ''' </summary>
    Public Function GetPharmacyBillMast(ByVal vscslno As String, ByVal ptno As String, ByVal docode As String, ByVal opcslno As String, ByVal mode As String) As System.Data.DataTable
        Dim AppSet As New AppSettings
        Dim olecmd As New OleDbCommand
        Dim oleconn As New OleDbConnection
        Dim sqlstr As String = ""
        Dim dtBillMast As New DataTable
        Dim suffix As String = ""
        Dim column As String = ""

        Try
            oleconn.ConnectionString = AppSet.GetConnectionString
            oleconn.Open()
            olecmd.Connection = oleconn
            ' The query is built as two Oracle WITH blocks: Bill selects the qualifying headers,
            ' and Refund totals the returns against those same bills. The final SELECT joins them.
            sqlstr = " With Bill as  "
            sqlstr &= "( "
            If mode = "S" Then
                sqlstr &= "SELECT Pbillmast.Bmc_Cacr,Pbillmast.Bmc_Ipop,Pbillmast.Pt_No,Pbillmast.Sa_Code,Pbillmast.Hoc_Ptname,Pbillmast.Do_Code,Pbillmast.Cu_Code, "
                sqlstr &= "Pbillmast.Bmn_Disper,Pbillmast.Ou_Code,Pbillmast.Bd_Code,Pbillmast.Bmd_Date,Pbillmast.Bm_No,Pbillmast.Bmc_Slno,Pbillmast.Pc_Cntrcode, "
                sqlstr &= "Pbillmast.Bmn_Gramt,(NVL(Pbillmast.Bmn_Netamt,0))Bmn_Netamt,Pbillmast.Bmc_Cancel,Pbillmast.Bmc_Close,Pbillmast.Bmn_Collected, "
                sqlstr &= "Pbillmast.Bmn_Balance,Pbillmast.Bmn_Adjpaid,Pbillmast.Bmn_Adjrecv,Pbillmast.Us_Code,Pbillmast.Bmn_Disamt,Pbillmast.Bmc_Patient,Pbillmast.Bmn_Outstand, "
                sqlstr &= "Pbillmast.Ip_No,Pbillmast.Bmc_Finyear,Pbillmast.Mrc_Slno,Pbillmast.Bmd_Candate,Pbillmast.Dmc_Slno,Pbillmast.Da_Code,Pbillmast.Bmc_Cashtype, "
                sqlstr &= "Pbillmast.Bmc_Name,Pbillmast.Bmc_Accno,Pbillmast.Bmd_Chqdate,Pbillmast.Bmc_No,Bmn_Advamount,Vsc_Slno,Phc_Name,Bmn_Mretamtop,Ins_Slno,Sc_Code, "
                sqlstr &= "NVL(Rpn_Ptpayable,0)Rpn_Ptpayable,NVL(Rpn_Totcopayment,0)Rpn_Totcopayment,NVL(Bmn_Credit,0)Bmn_Credit,Bmd_Eddate,(NVL(Bmn_Saletaxch,0))Bmn_Saletaxch, "
                sqlstr &= "(NVL(Bmn_Saletaxcr,0))Bmn_Saletaxcr,NVL(Bmn_Sgstamt,0)Bmn_Sgstamt,NVL(Bmn_Cgstamt,0)Bmn_Cgstamt,NVL(Bmn_Taxsplit1ch,0)Bmn_Taxsplit1ch, "
                sqlstr &= "NVL(Bmn_Taxsplit2ch,0)Bmn_Taxsplit2ch,NVL(Bmn_Taxsplit1cr,0)Bmn_Taxsplit1cr,NVL(Bmn_Taxsplit2cr,0)Bmn_Taxsplit2cr,"
                sqlstr &= "Nvl(Bmn_Cessch,0) Cessch,Nvl(Bmn_Cesscr,0) Cesscr "
                sqlstr &= "  FROM Pbillmast, Pharmacy "
                sqlstr &= " WHERE     Pbillmast.Ou_Code = Pharmacy.Ou_Code(+) "
                sqlstr &= "       AND NVL (Bmc_Cancel, 'N') = 'N' "
                ' AddCodeListParameters appends its parameters here, before the visit and patient
                ' parameters below. OLE DB binds "?" by position, so these calls must stay in the
                ' order the placeholders appear in the text.
                sqlstr &= "       AND Do_Code IN ( " & AddCodeListParameters(olecmd, docode) & " ) "
                sqlstr &= "       AND Pbillmast.Bmc_Cacr = 'O' "
                ' The subquery narrows the bills to those with at least one detail line in the
                ' wanted Opc_Slno state, here a null one. The outer conditions repeat the visit
                ' and patient filter on the header itself.
                sqlstr &= "       AND Bmc_Slno IN "
                sqlstr &= "              (SELECT DISTINCT A.Bmc_Slno "
                sqlstr &= "                 FROM Pbilldetl A, Pbillmast B "
                sqlstr &= "                WHERE     A.Bmc_Slno = B.Bmc_Slno "
                sqlstr &= "                      AND A.Opc_Slno IS NULL "
                sqlstr &= "                      AND B.Vsc_Slno = ? "
                ' A Nothing argument is passed as an empty string rather than left out, so the
                ' parameter count still matches the placeholders.
                olecmd.Parameters.AddWithValue("?", If(vscslno, ""))
                sqlstr &= "                      AND B.Pt_No = ?) "
                olecmd.Parameters.AddWithValue("?", If(ptno, ""))
                sqlstr &= "       AND Pbillmast.Vsc_Slno = ? "
                olecmd.Parameters.AddWithValue("?", If(vscslno, ""))
                sqlstr &= "       AND Pt_No =?"
                olecmd.Parameters.AddWithValue("?", If(ptno, ""))
            Else
                ' Uses the same column list as the "S" branch so the Bill block has one shape. The
                ' only difference is that detail lines must match opcslno and there is no doctor
                ' filter, so the parameter order becomes opcslno, vscslno, ptno, vscslno, ptno.
                sqlstr &= "SELECT Pbillmast.Bmc_Cacr,Pbillmast.Bmc_Ipop,Pbillmast.Pt_No,Pbillmast.Sa_Code,Pbillmast.Hoc_Ptname,Pbillmast.Do_Code,Pbillmast.Cu_Code, "
                sqlstr &= "Pbillmast.Bmn_Disper,Pbillmast.Ou_Code,Pbillmast.Bd_Code,Pbillmast.Bmd_Date,Pbillmast.Bm_No,Pbillmast.Bmc_Slno,Pbillmast.Pc_Cntrcode, "
                sqlstr &= "Pbillmast.Bmn_Gramt,(NVL(Pbillmast.Bmn_Netamt,0))Bmn_Netamt,Pbillmast.Bmc_Cancel,Pbillmast.Bmc_Close,Pbillmast.Bmn_Collected, "
                sqlstr &= "Pbillmast.Bmn_Balance,Pbillmast.Bmn_Adjpaid,Pbillmast.Bmn_Adjrecv,Pbillmast.Us_Code,Pbillmast.Bmn_Disamt,Pbillmast.Bmc_Patient,Pbillmast.Bmn_Outstand, "
                sqlstr &= "Pbillmast.Ip_No,Pbillmast.Bmc_Finyear,Pbillmast.Mrc_Slno,Pbillmast.Bmd_Candate,Pbillmast.Dmc_Slno,Pbillmast.Da_Code,Pbillmast.Bmc_Cashtype, "
                sqlstr &= "Pbillmast.Bmc_Name,Pbillmast.Bmc_Accno,Pbillmast.Bmd_Chqdate,Pbillmast.Bmc_No,Bmn_Advamount,Vsc_Slno,Phc_Name,Bmn_Mretamtop,Ins_Slno,Sc_Code, "
                sqlstr &= "NVL(Rpn_Ptpayable,0)Rpn_Ptpayable,NVL(Rpn_Totcopayment,0)Rpn_Totcopayment,NVL(Bmn_Credit,0)Bmn_Credit,Bmd_Eddate,(NVL(Bmn_Saletaxch,0))Bmn_Saletaxch, "
                sqlstr &= "(NVL(Bmn_Saletaxcr,0))Bmn_Saletaxcr,NVL(Bmn_Sgstamt,0)Bmn_Sgstamt,NVL(Bmn_Cgstamt,0)Bmn_Cgstamt,NVL(Bmn_Taxsplit1ch,0)Bmn_Taxsplit1ch, "
                sqlstr &= "NVL(Bmn_Taxsplit2ch,0)Bmn_Taxsplit2ch,NVL(Bmn_Taxsplit1cr,0)Bmn_Taxsplit1cr,NVL(Bmn_Taxsplit2cr,0)Bmn_Taxsplit2cr,"
                sqlstr &= "Nvl(Bmn_Cessch,0) Cessch,Nvl(Bmn_Cesscr,0) Cesscr "
                sqlstr &= "  FROM Pbillmast, Pharmacy "
                sqlstr &= " WHERE     Pbillmast.Ou_Code = Pharmacy.Ou_Code(+) "
                sqlstr &= "       AND NVL (Bmc_Cancel, 'N') = 'N' "
                sqlstr &= "       AND Pbillmast.Bmc_Cacr = 'O' "
                sqlstr &= "       AND Bmc_Slno IN "
                sqlstr &= "              (SELECT DISTINCT A.Bmc_Slno "
                sqlstr &= "                 FROM Pbilldetl A, Pbillmast B "
                sqlstr &= "                WHERE     A.Bmc_Slno = B.Bmc_Slno "
                sqlstr &= "                      AND A.Opc_Slno = ? "
                olecmd.Parameters.AddWithValue("?", If(opcslno, ""))
                sqlstr &= "                      AND B.Vsc_Slno = ? "
                olecmd.Parameters.AddWithValue("?", If(vscslno, ""))
                sqlstr &= "                      AND B.Pt_No = ?) "
                olecmd.Parameters.AddWithValue("?", If(ptno, ""))
                sqlstr &= "       AND Pbillmast.Vsc_Slno = ? "
                olecmd.Parameters.AddWithValue("?", If(vscslno, ""))
                sqlstr &= "       AND Pt_No = ? "
                olecmd.Parameters.AddWithValue("?", If(ptno, ""))
            End If
            sqlstr &= "), "
            sqlstr &= "Refund as  "
            sqlstr &= "( "
            sqlstr &= "SELECT  Bill.Bmc_Slno, "
            ' For a bill with no scheme code, or a return line with no scheme flag, the patient
            ' bears amount minus discount. Otherwise the patient bears only the return copayment.
            ' CoPayment and Rpn_Ptpayable use the same expression.
            sqlstr &= "SUM(DECODE(NVL(Bill.Sc_Code,'-'),'-',(NVL(a.Mrn_Amount,0)-NVL(a.Mrn_Disamt,0)), "
            sqlstr &= "    DECODE(NVL(a.Rpc_Scheme,'N'),'N',(NVL(a.Mrn_Amount,0)-NVL(a.Mrn_Disamt,0)),(NVL(a.Rpn_Rtcopayment,0))))) CoPayment, "
            sqlstr &= "SUM(DECODE(NVL(Bill.Sc_Code,'-'),'-',(NVL(a.Mrn_Amount,0)-NVL(a.Mrn_Disamt,0)), "
            sqlstr &= "    DECODE(NVL(a.Rpc_Scheme,'N'),'N',(NVL(a.Mrn_Amount,0)-NVL(a.Mrn_Disamt,0)),(NVL(a.Rpn_Rtcopayment,0))))) Rpn_Ptpayable, "
            ' Credit is the part of a scheme return not borne by the patient. For example, with
            ' Sc_Code set, Rpc_Scheme 'Y', amount 200, discount 20 and copayment 50, Rpn_Ptpayable
            ' is 50 and Bmn_Credit is 180 - 50 = 130. Non-scheme lines add 0.
            sqlstr &= "SUM(DECODE(NVL(Bill.Sc_Code,'-'),'-',0,DECODE(NVL(a.Rpc_Scheme,'N'),'N',0,(NVL(a.Mrn_Amount,0)-NVL(a.Mrn_Disamt,0))-(NVL(a.Rpn_Rtcopayment,0)))))   Bmn_Credit, "
            sqlstr &= "SUM (NVL (a.MRN_AMOUNT, 0)) MRN_AMOUNT, "
            sqlstr &= "                  SUM (NVL (a.MRN_DISAMT, 0)) MRN_DISAMT, "
            sqlstr &= "                  SUM (NVL (a.MRN_AMOUNT, 0)-NVL (a.MRN_DISAMT, 0)) MRN_NETAMT, "
            sqlstr &= "                  SUM (NVL (a.RPN_RTCOPAYMENT, 0)) RPN_RTCOPAYMENT,                "
            sqlstr &= "                  SUM (NVL (a.MRN_TOTTAXCH, 0)) MRN_TOTTAXCH, "
            sqlstr &= "                  SUM (NVL (a.MRN_TOTTAXCR, 0)) MRN_TOTTAXCR, "
            ' Note the mapping: TAXSPLIT1 sums CGST and TAXSPLIT2 sums SGST. The final SELECT
            ' subtracts them from Bmn_Cgstamt and Bmn_Sgstamt to match.
            sqlstr &= "                  SUM (NVL (a.MRN_CGSTAMT, 0)) MRN_TAXSPLIT1, "
            sqlstr &= "                  SUM (NVL (a.MRN_SGSTAMT, 0)) MRN_TAXSPLIT2, "
            sqlstr &= "                  SUM (NVL (a.MRN_TAXSPLIT1CH, 0)) MRN_TAXSPLIT1CH, "
            sqlstr &= "                  SUM (NVL (a.MRN_TAXSPLIT2CH, 0)) MRN_TAXSPLIT2CH, "
            sqlstr &= "                  SUM (NVL (a.MRN_TAXSPLIT1CR, 0)) MRN_TAXSPLIT1CR, "
            sqlstr &= "                  SUM (NVL (a.MRN_TAXSPLIT2CR, 0)) MRN_TAXSPLIT2CR, "
            ' Cess is split the same way as payable and credit. Non-scheme return lines count
            ' toward Cessch and scheme lines toward Cesscr.
            sqlstr &= "  Sum(Decode(Nvl(Bill.Sc_Code,'-'),'-',Nvl(a.Mrn_Cess,0),Decode(Nvl(a.Rpc_Scheme,'N'),'N', Nvl(a.Mrn_Cess,0),0))) Cessch,"
            sqlstr &= "  Sum(Decode(Nvl(Bill.Sc_Code,'-'),'-',0,Decode(Nvl(a.Rpc_Scheme,'N'),'N',0, Nvl(a.Mrn_Cess,0)))) Cesscr "
            ' Only non-cancelled returns of type 'O' are counted, grouped per bill. The join to
            ' Bill keeps returns on bills outside the selection out of the totals.
            sqlstr &= "                FROM Mretdetl a,Bill "
            sqlstr &= "               WHERE     a.Bmc_Slno = Bill.Bmc_Slno "
            sqlstr &= "                     AND NVL (Mrc_Cancel, 'N') = 'N' "
            sqlstr &= "                     AND a.Mrc_Cacr = 'O' "
            sqlstr &= "                     group by  Bill.Bmc_Slno "
            sqlstr &= ") "
            sqlstr &= "Select  "
            sqlstr &= "Bill.Bmc_Cacr,Bill.Bmc_Ipop,Bill.Pt_No,Bill.Sa_Code,Bill.Hoc_Ptname,Bill.Do_Code,Bill.Cu_Code,Bill.Bmn_Disper,Bill.Ou_Code,Bill.Bd_Code, "
            sqlstr &= "Bill.Bmd_Date,Bill.Bm_No,Bill.Bmc_Slno,Bill.Pc_Cntrcode, "
            sqlstr &= "Bill.Bmn_Gramt, "
            ' Net amount is the bill net minus the returned amount after discount. For example,
            ' net 500 with returns of amount 120 and discount 20 gives 500 - 100 = 400.
            sqlstr &= "Bill.Bmn_Netamt -nvl(Refund.MRN_NETAMT,0) Bmn_Netamt, "
            sqlstr &= "Bill.Bmc_Cancel,Bill.Bmc_Close,Bill.Bmn_Collected,Bill.Bmn_Balance, "
            sqlstr &= "Bill.Bmn_Adjpaid,Bill.Bmn_Adjrecv,Bill.Us_Code,Bill.Bmn_Disamt,Bill.Bmc_Patient,Bill.Bmn_Outstand,Bill.Ip_No,Bill.Bmc_Finyear,Bill.Mrc_Slno,Bill.Bmd_Candate, "
            sqlstr &= "Bill.Dmc_Slno,Bill.Da_Code,Bill.Bmc_Cashtype,Bill.Bmc_Name,Bill.Bmc_Accno,Bill.Bmd_Chqdate,Bill.Bmc_No,Bill.Bmn_Advamount,Bill.Vsc_Slno,Bill.Phc_Name,Bill.Bmn_Mretamtop, "
            sqlstr &= "Bill.Ins_Slno,Bill.Sc_Code,Bill.Bmd_Eddate, "
            sqlstr &= "Bill.Rpn_Ptpayable- nvl(refund.Rpn_Ptpayable,0) Rpn_Ptpayable, "
            ' Subtracts the raw sum of return copayments, not the scheme-dependent CoPayment total
            ' computed in Refund.
            sqlstr &= "Bill.Rpn_Totcopayment-NVL (Refund.RPN_RTCOPAYMENT, 0) Rpn_Totcopayment, "
            sqlstr &= "Bill.Bmn_Credit-NVL (Refund.Bmn_Credit, 0) Bmn_Credit, "
            sqlstr &= "Bill.Bmn_Saletaxch - NVL (Refund.MRN_TOTTAXCH, 0) Bmn_Saletaxch, "
            sqlstr &= "Bill.Bmn_Saletaxcr -NVL (Refund.MRN_TOTTAXCR, 0) Bmn_Saletaxcr, "
            sqlstr &= "Bill.Bmn_Sgstamt- NVL (Refund.MRN_TAXSPLIT2, 0) Bmn_Sgstamt, "
            sqlstr &= "Bill.Bmn_Cgstamt-NVL (Refund.MRN_TAXSPLIT1, 0) Bmn_Cgstamt, "
            sqlstr &= "Bill.Bmn_Taxsplit1ch- NVL (Refund.MRN_TAXSPLIT1CH, 0) Bmn_Taxsplit1ch, "
            sqlstr &= "Bill.Bmn_Taxsplit2ch- NVL (Refund.MRN_TAXSPLIT2CH, 0) Bmn_Taxsplit2ch, "
            sqlstr &= "Bill.Bmn_Taxsplit1cr-NVL (Refund.MRN_TAXSPLIT1CR, 0) Bmn_Taxsplit1cr, "
            sqlstr &= "Bill.Bmn_Taxsplit2cr-NVL (Refund.MRN_TAXSPLIT2CR, 0) Bmn_Taxsplit2cr, "
            sqlstr &= "Bill.Cessch - Nvl(Refund.Cessch,0) Cessch,"
            sqlstr &= "Bill.Cesscr - Nvl(Refund.Cesscr,0) Cesscr "
            ' The (+) outer join keeps bills that have no returns. Their Refund columns are null,
            ' so every NVL(...,0) leaves the original values unchanged.
            sqlstr &= " from bill,Refund where Bill.bmc_slno=Refund.bmc_slno(+) "
            sqlstr &= "ORDER BY bill.Bmd_Date, bill.Bm_No "
            olecmd.CommandText = sqlstr

            ' Load pulls every row into the table before the reader is closed. The connection
            ' stays open until Finally.
            Using drdBillMast As OleDbDataReader = olecmd.ExecuteReader
                dtBillMast.Load(drdBillMast) 'Reading data
            End Using
            Return dtBillMast
        Catch exp As Exception
            ' The log entry records the class, the method name, the exception message and the
            ' current web request URL. The method then returns whatever the table holds, often
            ' empty, instead of rethrowing.
            Dim exceptionMessage As New System.Text.StringBuilder()
            exceptionMessage.Append("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name)
            exceptionMessage.Append(" : " & System.Reflection.MethodBase.GetCurrentMethod().Name)
            exceptionMessage.Append(" , Exception: " & exp.Message)
            exceptionMessage.Append(" Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl)
            exceptionMessage.Append(" - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name)
            AppSet.SaveTextToFile(exceptionMessage.ToString, exp, "", "")
            Return dtBillMast
        Finally
            ' Runs on both success and failure, so the connection is released even when the query
            ' throws.
            olecmd.Dispose()
            oleconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the non-cancelled surgery rows for a visit from two UNION ALL branches. One branch
    ''' filters by charging doctor codes and the other by the theatre or chief op serial. The column
    ''' and suffix predicates switch on exactly one branch: "S" keeps the doctor branch and "E"
    ''' keeps the op-serial branch.
    ''' </summary>
    Public Function GetSurgeryBillMast(ByVal vscslno As String, ByVal ptno As String, ByVal docode As String, ByVal opcslno As String, ByVal mode As String) As System.Data.DataTable
        Dim AppSet As New AppSettings
        Dim olecmd As New OleDbCommand
        Dim oleconn As New OleDbConnection
        Dim sqlstr As String = ""
        Dim dtSurgeryBill As New DataTable
        Dim suffix As String = ""
        Dim column As String = ""

        Try
            ' These are fixed SQL truths placed into each branch's WHERE. Under "S", 'I'='I' is
            ' true and 'E'='I' is false. Under "E" the reverse holds. Values are set only for
            ' these two modes.
            If mode = "S" Then
                column = "'I'='I'"
                suffix = "'E'='I'"
            ElseIf mode = "E" Then
                column = "'I'='E'"
                suffix = "'E'='E'"
            End If

            oleconn.ConnectionString = AppSet.GetConnectionString
            oleconn.Open()
            olecmd.Connection = oleconn
            sqlstr = "Select Sr_Slno,Srd_Date, "
            ' Operation and theatre charges are returned net of copayment and discount. For
            ' example, operation 1000, copayment 200 and discount 100 give 700. Gross adds both
            ' raw charges before any deduction.
            sqlstr &= "(Nvl(Srn_Operation,0) - (Nvl(Srn_Opercopayamt,0) + Nvl(Srn_Operdis,0))) Srn_Operation, "
            sqlstr &= "(Nvl(Srn_Theater,0) - (Nvl(Srn_Thercopayamt,0) + Nvl(Srn_Theardis,0))) Srn_Theater, "
            sqlstr &= "Nvl(Srn_Operation,0) + Nvl(Srn_Theater,0) Gross, "
            sqlstr &= "Nvl(Srn_Opercopayamt,0) Srn_Opercopayamt,Nvl(Srn_Thercopayamt,0) Srn_Thercopayamt, "
            ' Refund is a constant 0 so both branches have the same shape as other bill listings
            ' that carry a refund column.
            sqlstr &= "0 Refund,Srn_Therscheme,Srn_Operscheme, "
            sqlstr &= "Nvl(Srn_Operdis,0) + Nvl(Srn_Theardis,0) Discount, "
            sqlstr &= "Src_Chdocode,Ou_Code,Ins_Slno,Ptc_Mhcode, "
            sqlstr &= "Nvl(Srn_Opertottaxch,0) + Nvl(Srn_Theattottaxch,0) Taxch, "
            sqlstr &= "Nvl(Srn_Opertottaxcr,0) + Nvl(Srn_Theattottaxcr,0) Taxcr, "
            sqlstr &= "Nvl(Srn_Opertaxsplit1,0) Srn_Opertaxsplit1,Nvl(Srn_Opertaxsplit2,0) Srn_Opertaxsplit2, "
            sqlstr &= "Nvl(Srn_Opertaxsplit1ch,0) Srn_Opertaxsplit1ch,Nvl(Srn_Opertaxsplit2ch,0) Srn_Opertaxsplit2ch, "
            sqlstr &= "Nvl(Srn_Opertaxsplit1cr,0) Srn_Opertaxsplit1cr,Nvl(Srn_Opertaxsplit2cr,0) Srn_Opertaxsplit2cr, "
            sqlstr &= "Nvl(Srn_Theattaxsplit1,0) Srn_Theattaxsplit1,Nvl(Srn_Theattaxsplit2,0) Srn_Theattaxsplit2, "
            sqlstr &= "Nvl(Srn_Theattaxsplit1ch,0) Srn_Theattaxsplit1ch,Nvl(Srn_Theattaxsplit2ch,0) Srn_Theattaxsplit2ch, "
            sqlstr &= "Nvl(Srn_Theattaxsplit1cr,0) Srn_Theattaxsplit1cr,Nvl(Srn_Theattaxsplit2cr,0) Srn_Theattaxsplit2cr "
            sqlstr &= "From Patsurgery "
            ' Doctor-code parameters are added first, then vscslno. This matches the placeholder
            ' order in this branch.
            sqlstr &= "Where Src_Chdocode In (" & AddCodeListParameters(olecmd, docode) & ") "
            sqlstr &= "And Vsc_Slno = ? And Nvl(Src_Cancel,'N') = 'N' And " & column & " "
            olecmd.Parameters.AddWithValue("?", If(vscslno, ""))
            ' The second SELECT must keep the same column count, order and types as the first for
            ' UNION ALL to work.
            sqlstr &= "Union All "
            sqlstr &= "Select Sr_Slno,Srd_Date, "
            sqlstr &= "(Nvl(Srn_Operation,0) - (Nvl(Srn_Opercopayamt,0) + Nvl(Srn_Operdis,0))) Srn_Operation, "
            sqlstr &= "(Nvl(Srn_Theater,0) - (Nvl(Srn_Thercopayamt,0) + Nvl(Srn_Theardis,0))) Srn_Theater, "
            sqlstr &= "Nvl(Srn_Operation,0) + Nvl(Srn_Theater,0) Gross, "
            sqlstr &= "Nvl(Srn_Opercopayamt,0) Srn_Opercopayamt,Nvl(Srn_Thercopayamt,0) Srn_Thercopayamt, "
            sqlstr &= "0 Refund,Srn_Therscheme,Srn_Operscheme, "
            sqlstr &= "Nvl(Srn_Operdis,0) + Nvl(Srn_Theardis,0) Discount, "
            sqlstr &= "Src_Chdocode,Ou_Code,Ins_Slno,Ptc_Mhcode, "
            sqlstr &= "Nvl(Srn_Opertottaxch,0) + Nvl(Srn_Theattottaxch,0) Taxch, "
            sqlstr &= "Nvl(Srn_Opertottaxcr,0) + Nvl(Srn_Theattottaxcr,0) Taxcr, "
            sqlstr &= "Nvl(Srn_Opertaxsplit1,0) Srn_Opertaxsplit1,Nvl(Srn_Opertaxsplit2,0) Srn_Opertaxsplit2, "
            sqlstr &= "Nvl(Srn_Opertaxsplit1ch,0) Srn_Opertaxsplit1ch,Nvl(Srn_Opertaxsplit2ch,0) Srn_Opertaxsplit2ch, "
            sqlstr &= "Nvl(Srn_Opertaxsplit1cr,0) Srn_Opertaxsplit1cr,Nvl(Srn_Opertaxsplit2cr,0) Srn_Opertaxsplit2cr, "
            sqlstr &= "Nvl(Srn_Theattaxsplit1,0) Srn_Theattaxsplit1,Nvl(Srn_Theattaxsplit2,0) Srn_Theattaxsplit2, "
            sqlstr &= "Nvl(Srn_Theattaxsplit1ch,0) Srn_Theattaxsplit1ch,Nvl(Srn_Theattaxsplit2ch,0) Srn_Theattaxsplit2ch, "
            sqlstr &= "Nvl(Srn_Theattaxsplit1cr,0) Srn_Theattaxsplit1cr,Nvl(Srn_Theattaxsplit2cr,0) Srn_Theattaxsplit2cr "
            sqlstr &= "From Patsurgery "
            ' Each IN holds a single placeholder, so opcslno matches as one value. It is added
            ' twice, once for each placeholder, followed by vscslno.
            sqlstr &= "Where (Theater_Opslno In (?) Or Chief_Opslno In (?)) "
            olecmd.Parameters.AddWithValue("?", If(opcslno, ""))
            olecmd.Parameters.AddWithValue("?", If(opcslno, ""))
            sqlstr &= "And Vsc_Slno = ? And Nvl(Src_Cancel,'N') = 'N' And " & suffix & " "
            olecmd.Parameters.AddWithValue("?", If(vscslno, ""))
            ' The ORDER BY applies to the combined union, sorting all rows by surgery date.
            sqlstr &= "Order By Srd_Date"
            olecmd.CommandText = sqlstr
            Using drdSurgeryBill As OleDbDataReader = olecmd.ExecuteReader
                dtSurgeryBill.Load(drdSurgeryBill)
            End Using
            Return dtSurgeryBill
        Catch exp As Exception
            Dim exceptionMessage As New System.Text.StringBuilder()
            exceptionMessage.Append("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name)
            exceptionMessage.Append(" : " & System.Reflection.MethodBase.GetCurrentMethod().Name)
            exceptionMessage.Append(" , Exception: " & exp.Message)
            exceptionMessage.Append(" Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl)
            exceptionMessage.Append(" - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name)
            AppSet.SaveTextToFile(exceptionMessage.ToString, exp, "", "")
            Return dtSurgeryBill
        Finally
            olecmd.Dispose()
            oleconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail charge lines of one surgery serial. Cancelled lines are left out, and
    ''' amounts and taxes default to 0 when null.
    ''' </summary>
    Public Function GetSurgeryBillDetl(ByVal srslno As String) As System.Data.DataTable
        Dim AppSet As New AppSettings
        Dim olecmd As New OleDbCommand
        Dim oleconn As New OleDbConnection
        Dim sqlstr As String = ""
        Dim dtSurgeryBillDetl As New DataTable
        Dim suffix As String = ""
        Dim column As String = ""

        Try

            oleconn.ConnectionString = AppSet.GetConnectionString
            oleconn.Open()
            olecmd.Connection = oleconn
            sqlstr &= "SELECT SR_SLNO, "
            sqlstr &= "  SRD_DATE, "
            sqlstr &= "  NVL(SRN_AMOUNT,0) GROSS, "
            ' SRN_AMOUNT is net of copayment and discount, while GROSS keeps the raw amount. For
            ' example, 500 with copayment 50 and discount 25 gives 425.
            sqlstr &= "  (NVL(SRN_AMOUNT,0)-(NVL(RPN_COPAYMENT,0)+NVL(SRN_DISCOUNT,0))) SRN_AMOUNT, "
            sqlstr &= "  NVL(SRN_DISCOUNT,0) SRN_DISCOUNT, "
            sqlstr &= "  NVL(RPN_COPAYMENT,0) RPN_COPAYMENT, "
            sqlstr &= "  RPC_SCHEME, "
            sqlstr &= "  NVL(SRN_REFUND,0) SRN_REFUND, "
            sqlstr &= "  PSC_REMARKS,NVL(PSN_TOTTAXCH,0) TAXCH,NVL(PSN_TOTTAXCR,0) TAXCR, "
            sqlstr &= "  Nvl(Psn_Tottaxsplit1,0) Psn_Tottaxsplit1,Nvl(Psn_Tottaxsplit2,0) Psn_Tottaxsplit2, "
            sqlstr &= "  Nvl(Psn_Taxsplit1ch,0) Psn_Taxsplit1ch,Nvl(Psn_Taxsplit2ch,0) Psn_Taxsplit2ch, "
            sqlstr &= "  Nvl(Psn_Taxsplit1cr,0) Psn_Taxsplit1cr,Nvl(Psn_Taxsplit2cr,0) Psn_Taxsplit2cr "
            sqlstr &= "FROM PATSURDETL "
            sqlstr &= "WHERE SR_SLNO    =? "
            olecmd.Parameters.AddWithValue("?", If(srslno, ""))
            ' The IS NULL branch is needed because SRC_CANCEL <> 'C' is unknown for null values
            ' and would drop lines that were never cancelled.
            sqlstr &= "AND (SRC_CANCEL <> 'C' "
            sqlstr &= "OR SRC_CANCEL   IS NULL)"
            olecmd.CommandText = sqlstr
            Using drdSurgeryBillDetl As OleDbDataReader = olecmd.ExecuteReader
                dtSurgeryBillDetl.Load(drdSurgeryBillDetl)
            End Using
            Return dtSurgeryBillDetl
        Catch exp As Exception
            Dim exceptionMessage As New System.Text.StringBuilder()
            exceptionMessage.Append("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name)
            exceptionMessage.Append(" : " & System.Reflection.MethodBase.GetCurrentMethod().Name)
            exceptionMessage.Append(" , Exception: " & exp.Message)
            exceptionMessage.Append(" Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl)
            exceptionMessage.Append(" - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name)
            AppSet.SaveTextToFile(exceptionMessage.ToString, exp, "", "")
            Return dtSurgeryBillDetl
        Finally
            olecmd.Dispose()
            oleconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated code list into "?" placeholders joined by commas, adding one command
    ''' parameter per code in the same order. It can be called at the point in the SQL text where
    ''' the IN list appears.
    ''' </summary>
    Private Function AddCodeListParameters(ByVal cmd As OleDbCommand, ByVal codeList As String) As String
        Dim placeholders As New System.Collections.Generic.List(Of String)
        ' A Nothing list is treated as empty. Each item is trimmed, so "D1, D2" yields the values
        ' D1 and D2.
        For Each item As String In If(codeList, "").Split(","c)
            Dim value As String = item.Trim()
            ' Quoted items lose their surrounding quotes and have doubled quotes collapsed. For
            ' example, 'D''2' becomes D'2, so lists written as SQL literals bind as plain values.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            ' Empty items, such as those produced by ",," or a trailing comma, add no parameter.
            If value.Length > 0 Then
                placeholders.Add("?")
                cmd.Parameters.AddWithValue("?", value)
            End If
        Next
        ' When no code survives, one empty-string parameter is added so the caller's IN ( ) still
        ' contains a placeholder and stays valid SQL.
        If placeholders.Count = 0 Then
            placeholders.Add("?")
            cmd.Parameters.AddWithValue("?", "")
        End If
        ' For the input "'D1', 'D''2',," the result is "?,?" with the parameters D1 and D'2.
        Return String.Join(",", placeholders.ToArray())
    End Function

End Class
