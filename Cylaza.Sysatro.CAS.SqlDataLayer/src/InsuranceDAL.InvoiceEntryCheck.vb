' Looks up bills that still carry a receivable balance, for insurance invoicing, and returns them
' as a DataTable. The SQL uses Oracle syntax (Nvl, Initcap, (+) outer joins) and runs through OLE
' DB. CheckInvoiceEntry picks one source table by module code, matches one bill by serial or by
' zero-padded number, nets the bill's credit against its refunds, and keeps only bills with a
' positive result. InvoiceDetailsGrid runs one fixed union over receipt, outpatient, inpatient,
' billing and pharmacy bills for a bill number and customer code, and numbers the rows for a grid.
' Both methods open their own connection, bind parameters by position, log any exception and
' return Nothing on failure.
Imports Cylaza.Sysatro.CAS.CoreBusinessLayer
Imports System.Data.OleDb
Imports System.Web
Partial Public Class InsuranceDAL

#Region "Insurance Invoice Entry"
    ''' <summary>
    ''' Returns a DataTable of matching bills for modul "BIL", "PBL", "OPC", "OPR" or "IPC", or
    ''' Nothing when any step throws. A non-empty modulslno takes precedence and InvNo is then
    ''' ignored; otherwise InvNo is trimmed and padded, so it must not be Nothing. Each listed
    ''' branch reads cuCode.Length, so cuCode must not be Nothing either; an empty cuCode skips the
    ''' customer filter.
    ''' </summary>
    Public Function CheckInvoiceEntry(ByVal modul As String, ByVal modulslno As String, ByVal cuCode As String, ByVal InvNo As String)
        Dim myappsettings As AppSettings = New AppSettings()
        Dim DbTrans As OleDbTransaction
        Dim DbCon As OleDbConnection = New OleDbConnection()
        Dim DbCmd As OleDbCommand = New OleDbCommand
        Dim DbDataReader As OleDbDataReader
        Dim SqlStr As String = ""
        Dim dt As New DataTable
        Dim Status As String = ""
        Dim Ex As String = ""
        Dim ExValue As String = ""
        Try
            ' The connection is opened before any SQL is built, so a connection failure goes
            ' straight to the catch block and yields Nothing.
            DbCon.ConnectionString = myappsettings.GetConnectionString()
            DbCon.Open()
            DbCmd.Connection = DbCon
            ' Each branch builds one SQL string and adds parameters in the exact order their ?
            ' markers appear, because OLE DB binds ? placeholders by position, not by name. Any
            ' other modul value leaves SqlStr empty; executing an empty command text throws, so
            ' the catch returns Nothing.
            If modul = "BIL" Then
                ' Ex holds the predicate that identifies the bill. It is reused in both halves of
                ' the union so that sale and refund rows refer to the same bill, and ExValue is
                ' bound once for each use.
                If modulslno <> "" Then
                    Ex = "And Billmast.Bmc_Slno = ? "
                    ExValue = modulslno
                Else
                    Ex = "And Billmast.Bm_No = ? "
                    ' The bill number is matched as six-character zero-padded text: " 123 "
                    ' becomes "000123". A number already six or more characters long stays as
                    ' trimmed.
                    ExValue = InvNo.Trim.PadLeft(6, "0")
                End If
                ' The inner union feeds an outer Group By, so the sale row and the refund rows of
                ' one bill collapse into a single net Credit. The (+) outer joins keep bills with
                ' no insurance link, and Insurance is then null. Only rows with Bmc_Cacr = 'R' and
                ' no cancel flag qualify.
                SqlStr = "Select Bm_No,Bmc_Slno,Bmd_Date,Insurance,Sum(Credit) Credit,Ptc_Name From (Select Bm_No,Bmc_Slno,Bmd_Date,Initcap(Inc_Desc) Insurance," & _
                        "(Nvl(Bmn_Credit,0)+Nvl(Rpn_Ptpayable,0))-Nvl(Bmn_Outcoll,0) Credit, Initcap(Ptc_Name) Ptc_Name " & _
                        "From Billmast,Patinsurance,Insurancemaster " & _
                        "Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                        "And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                        "And Bmc_Cacr = 'R' And Nvl(Bmc_Cancel,'N') = 'N' " & Ex
                ' Binds the first ?, the one Ex contributes to the sale half.
                DbCmd.Parameters.AddWithValue("?", ExValue)
                ' The customer filter is appended right after Ex, so its parameter follows ExValue
                ' in the positional list.
                If cuCode.Length > 0 Then
                    SqlStr = SqlStr & "And Billmast.Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                End If
                ' The second half yields one row per refund of the same bill, with the refunded
                ' credit negated so that Sum(Credit) subtracts it.
                SqlStr &= "Union All "
                SqlStr &= "Select Billmast.Bm_No,Billmast.Bmc_Slno,Billmast.Bmd_Date,Initcap(Inc_Desc) Insurance,Nvl(Refundbillmast.Bmn_Rtcredit,0) * -1 Credit, "
                SqlStr &= "Initcap(Ptc_Name) Ptc_Name "
                SqlStr &= "From Billmast,Patinsurance,Insurancemaster,Refundbillmast "
                SqlStr &= "Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+) "
                SqlStr &= "And Patinsurance.In_Code = Insurancemaster.In_Code(+) "
                SqlStr &= "And Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno "
                SqlStr &= "And Bmc_Cacr = 'R' And Rfc_Cacr = 'R' "
                ' Ex appears again here, so the refund half needs its own copy of ExValue.
                SqlStr &= "And Nvl(Bmc_Cancel,'N') = 'N' And Nvl(Rfc_Cancel,'N') = 'N' " & Ex
                DbCmd.Parameters.AddWithValue("?", ExValue)
                ' Filters both the refund record's customer code and the bill's customer code,
                ' adding two parameters in the order of their markers.
                If cuCode.Length > 0 Then
                    SqlStr = SqlStr & "And Refundbillmast.Rfc_Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                    SqlStr = SqlStr & "And Billmast.Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                End If
                ' Groups by the identifying and display columns, so each bill yields one row.
                ' Example: Bmn_Credit 500, Rpn_Ptpayable null (counted as 0) and Bmn_Outcoll 200
                ' give 300; a refund of 300 adds -300; the sum is 0, and the Having clause drops
                ' the bill.
                SqlStr &= ") Group By Bm_No,Bmc_Slno,Bmd_Date,Insurance,Ptc_Name "
                SqlStr &= " Having Sum(Credit) > 0"

            ElseIf modul = "PBL" Then
                If modulslno <> "" Then
                    Ex = "And Bmc_Slno = ? "
                    ExValue = modulslno
                Else
                    Ex = "And Bm_No = ? "
                    ExValue = InvNo.Trim.PadLeft(6, "0")
                End If
                ' Example: Rpn_Ptpayable 100, Bmn_Credit 400, Bmn_Mretamt 50 and Bmn_Outcoll 150
                ' give 500 - 200 = 300. Bmn_Mretamt and Bmn_Outcoll are not wrapped in Nvl, so a
                ' null in either makes Credit null, and the row fails the final > 0 test.
                SqlStr = "Select Bm_No,Bmc_Slno,Bmd_Date,Initcap(Inc_Desc) Insurance, ((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) - (Bmn_Mretamt + Bmn_Outcoll)) Credit, Initcap(Hoc_Ptname) Ptc_Name " & _
                        "From Pbillmast,Patinsurance,Insurancemaster " & _
                        "Where Pbillmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                        "And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                        "And Bmc_Cacr = 'R' And Nvl(Bmc_Cancel,'N') = 'N' " & Ex & " "
                ' Ex is the only marker so far, so ExValue is bound first.
                DbCmd.Parameters.AddWithValue("?", ExValue)
                If cuCode.Length > 0 Then
                    SqlStr = SqlStr & "And Pbillmast.Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                End If
                ' Repeats the Credit expression in the Where clause because a select-list alias
                ' cannot be referenced there.
                SqlStr &= "And ((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) - (Bmn_Mretamt + Bmn_Outcoll)) > 0"
            ElseIf modul = "OPC" Then
                If modulslno <> "" Then
                    Ex = "And Opbillmast.Opc_Slno = ? "
                    ExValue = modulslno
                Else
                    Ex = "And Opbillmast.Op_No = ? "
                    ExValue = InvNo.Trim.PadLeft(6, "0")
                End If
                ' Outpatient columns are aliased to the billing names (Bm_No, Bmc_Slno, Bmd_Date),
                ' so every module returns the same column set. Patient is joined without (+), so a
                ' bill with no matching Patient row is not returned.
                SqlStr = "Select Bm_No,Bmc_Slno,Bmd_Date,Insurance,Sum(Credit) Credit,Ptc_Name From ( Select Op_No Bm_No,Opc_Slno Bmc_Slno,Opd_Date Bmd_Date,Initcap(Inc_Desc) Insurance, " & _
                    "Nvl(Opn_Credit,0) - Nvl(Opn_Crrecvd,0) Credit, Initcap(Patient.Ptc_Ptname) Ptc_Name " & _
                    "From Opbillmast,Patinsurance,Insurancemaster,Patient " & _
                    "Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                    "And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                    "And Opbillmast.Pt_No = Patient.Pt_No " & _
                    "And Opc_Cacr = 'R' And Nvl(Opn_Cancel,'N') = 'N' " & Ex & " "
                ' Binds the Ex marker of the sale half; the customer marker, if any, comes next.
                DbCmd.Parameters.AddWithValue("?", ExValue)
                If cuCode.Length > 0 Then
                    SqlStr = SqlStr & "And Opbillmast.Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                End If
                ' The refund half subtracts Ron_Credit for each refund of the same outpatient
                ' bill.
                SqlStr &= "Union All "
                SqlStr &= "Select Opbillmast.Op_No Bm_No,Opbillmast.Opc_Slno Bmc_Slno,Opbillmast.Opd_Date Bmd_Date, "
                SqlStr &= "Initcap(Inc_Desc) Insurance,Nvl(Opbillrefundmast.Ron_Credit,0) * -1 Credit,Initcap(Patient.Ptc_Ptname) Ptc_Name "
                SqlStr &= "From Opbillmast,Patinsurance,Insurancemaster,Patient,Opbillrefundmast "
                SqlStr &= "Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+) "
                SqlStr &= "And Patinsurance.In_Code = Insurancemaster.In_Code(+) "
                SqlStr &= "And Opbillmast.Pt_No = Patient.Pt_No "
                SqlStr &= "And Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno "
                SqlStr &= "And Opbillmast.Opc_Cacr = 'R' And Opbillrefundmast.Roc_Cacr = 'R' "
                SqlStr &= "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Roc_Cancel,'N') = 'N' " & Ex & " "
                DbCmd.Parameters.AddWithValue("?", ExValue)
                ' This refund half filters only the bill's customer code, not the refund's, so it
                ' adds a single parameter.
                If cuCode.Length > 0 Then
                    SqlStr = SqlStr & "And Opbillmast.Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                End If
                ' As in the billing branch, only bills whose net credit stays above zero after
                ' refunds are returned.
                SqlStr &= ") Group By Bm_No,Bmc_Slno,Bmd_Date,Insurance,Ptc_Name "
                SqlStr &= "Having Sum(Credit) > 0"
            ElseIf modul = "OPR" Then
                If modulslno <> "" Then
                    Ex = "And Receiptmast.Rpc_Slno = ? "
                    ExValue = modulslno
                Else
                    Ex = "And Receiptmast.Rp_No = ? "
                    ExValue = InvNo.Trim.PadLeft(6, "0")
                End If
                ' Receipts follow the billing shape: Rp_No and Rpc_Slno are aliased to the bill
                ' columns, and Credit is credit plus patient payable minus Rpn_Outcoll.
                SqlStr = "Select Bm_No,Bmc_Slno,Bmd_Date,Insurance,Sum(Credit) Credit,Ptc_Name From ( Select Rp_No Bm_No,Rpc_Slno Bmc_Slno,Rpd_Date Bmd_Date,Initcap(Inc_Desc) Insurance, " & _
                         "(Nvl(Rpn_Credit,0) + Nvl(Rpn_Ptpayable,0)) - Nvl(Rpn_Outcoll,0) Credit, Initcap(Ptc_Name) Ptc_Name " & _
                         "From Receiptmast,Patinsurance,Insurancemaster " & _
                         "Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+) " & _
                         "And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                         "And Rpc_Cacr = 'R' And Nvl(Rpc_Cancel,'N') = 'N' " & Ex & " "
                ' Binds the sale half's Ex marker before any customer marker.
                DbCmd.Parameters.AddWithValue("?", ExValue)
                If cuCode.Length > 0 Then
                    SqlStr = SqlStr & "And Receiptmast.Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                End If
                SqlStr &= "Union All "
                SqlStr &= "Select Receiptmast.Rp_No Bm_No,Receiptmast.Rpc_Slno Bmc_Slno,Receiptmast.Rpd_Date Bmd_Date,Initcap(Inc_Desc) Insurance, "
                SqlStr &= "Nvl(Refundreceiptmast.Rpn_Rtcredit,0) * -1 Credit,Initcap(Ptc_Name) Ptc_Name "
                SqlStr &= "From Receiptmast,Patinsurance,Insurancemaster,Refundreceiptmast "
                SqlStr &= "Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+) "
                SqlStr &= "And Patinsurance.In_Code = Insurancemaster.In_Code(+) "
                SqlStr &= "And Receiptmast.Rpc_Slno = Refundreceiptmast.Rpc_Slno "
                SqlStr &= "And Receiptmast.Rpc_Cacr = 'R' And Refundreceiptmast.Rfc_Cacr = 'R' "
                SqlStr &= "And Nvl(Rpc_Cancel,'N') = 'N' And Nvl(Rfc_Cancel,'N') = 'N' " & Ex & " "
                DbCmd.Parameters.AddWithValue("?", ExValue)
                ' Two customer markers follow Ex in this half, the receipt's first and then the
                ' refund's, matching the two parameters added below.
                If cuCode.Length > 0 Then
                    SqlStr = SqlStr & "And Receiptmast.Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                    SqlStr = SqlStr & "And Refundreceiptmast.Rfc_Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                End If
                SqlStr &= ") Group By Bm_No,Bmc_Slno,Bmd_Date,Insurance,Ptc_Name "
                SqlStr &= "Having Sum(Credit) > 0"
            ElseIf modul = "IPC" Then
                If modulslno <> "" Then
                    Ex = "And Disbillmast.Dmc_Slno = ? "
                    ExValue = modulslno
                Else
                    Ex = "And Disbillmast.Dm_No = ? "
                    ExValue = InvNo.Trim.PadLeft(6, "0")
                End If
                ' Inpatient discharge bills reach Patinsurance through the admission record
                ' (Ipadmiss.Ins_Slno), not through a column on the bill. The joins to Patient and
                ' Ipadmiss are inner, so both rows must exist.
                SqlStr = "Select Bm_No,Bmc_Slno,Bmd_Date,Insurance,Sum(Credit) Credit,Ptc_Name From ( Select Disbillmast.Dm_No Bm_No,Disbillmast.Dmc_Slno Bmc_Slno,Disbillmast.Dmd_Date Bmd_Date,Initcap(Inc_Desc) Insurance, " & _
                        "Nvl(Dmn_Credit,0) - Nvl(Dmn_Crrecvd,0) Credit, Initcap(Patient.Ptc_Ptname) Ptc_Name " & _
                        "From Disbillmast,Ipadmiss,Patient,Patinsurance,Insurancemaster " & _
                        "Where Disbillmast.Pt_no = Patient.Pt_No And Disbillmast.Ip_No = Ipadmiss.Ip_No " & _
                        "And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+) And Patinsurance.In_Code = Insurancemaster.In_Code(+) " & _
                        "And Disbillmast.Dmc_Cacr = 'R' And Nvl(Dmc_Cancel,'N') = 'N' " & Ex & " "
                ' Binds the Ex marker of the discharge-bill half.
                DbCmd.Parameters.AddWithValue("?", ExValue)
                If cuCode.Length > 0 Then
                    SqlStr = SqlStr & "And Disbillmast.Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                End If
                SqlStr &= "Union All "
                SqlStr &= "Select Disbillmast.Dm_No Bm_No,Disbillmast.Dmc_Slno Bmc_Slno,Disbillmast.Dmd_Date Bmd_Date,Initcap(Inc_Desc) Insurance, "
                SqlStr &= "Nvl(Iprefundmast.Rin_Credit,0) * -1 Credit,Initcap(Patient.Ptc_Ptname) Ptc_Name "
                SqlStr &= "From Disbillmast,Ipadmiss,Patient,Patinsurance,Insurancemaster,Iprefundmast "
                SqlStr &= "Where Disbillmast.Pt_no = Patient.Pt_No "
                SqlStr &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No "
                SqlStr &= "And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+) "
                SqlStr &= "And Patinsurance.In_Code = Insurancemaster.In_Code(+) "
                SqlStr &= "And Disbillmast.Dmc_Slno = Iprefundmast.Dmc_Slno "
                SqlStr &= "And Disbillmast.Dmc_Cacr = 'R' And Iprefundmast.Ric_Cacr = 'R' "
                SqlStr &= "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Iprefundmast.Ric_Cancel,'N') = 'N' " & Ex & " "
                ' The refund half repeats Ex, so ExValue is bound a second time here.
                DbCmd.Parameters.AddWithValue("?", ExValue)
                ' Both the discharge bill and the refund record must carry the customer code, so
                ' two parameters are added in marker order.
                If cuCode.Length > 0 Then
                    SqlStr = SqlStr & "And Disbillmast.Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                    SqlStr = SqlStr & "And Iprefundmast.Cu_Code = ? "
                    DbCmd.Parameters.AddWithValue("?", cuCode)
                End If
                SqlStr &= ") Group By Bm_No,Bmc_Slno,Bmd_Date,Insurance,Ptc_Name "
                SqlStr &= "Having Sum(Credit) > 0"
            End If
            ' The command text is assigned only after all parameters are added; what matters is
            ' that the parameter order matches the marker order in the final string.
            DbCmd.CommandText = SqlStr
            DbDataReader = DbCmd.ExecuteReader()
            Using DbDataReader
                ' DataTable.Load reads every row, and the Using block disposes the reader before
                ' the connection is closed.
                dt.Load(DbDataReader)
            End Using
            ' Close covers the success path; the Finally block disposes the command and connection
            ' on every path, including after the Return.
            DbCon.Close()
            Return dt
        Catch Ex1 As Exception
            If DbTrans IsNot Nothing Then DbTrans.Rollback()
            ' Logs the declaring type and method name, the exception message and the current
            ' request's raw URL, and passes the exception along.
            myappsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex1.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex1, "", "")
            ' A null return is the only failure signal callers get. An empty DataTable means the
            ' query ran but found no qualifying bill.
            Return Nothing
        Finally
            DbCmd.Dispose()
            DbCon.Dispose()
        End Try
    End Function
#End Region

#Region "HCM Invoice Gen Based on Insurance Bill Search"
    ''' <summary>
    ''' Returns a numbered grid of positive-balance items whose receipt, outpatient, inpatient,
    ''' billing or pharmacy number equals billNo for customer CuCode, or Nothing on failure. billNo
    ''' is matched exactly as given, with no trimming or padding.
    ''' </summary>
    Public Function InvoiceDetailsGrid(ByVal billNo As String, ByVal CuCode As String)
        Dim myappsettings As AppSettings = New AppSettings()
        Dim DbTrans As OleDbTransaction
        Dim DbCon As OleDbConnection = New OleDbConnection()
        Dim DbCmd As OleDbCommand = New OleDbCommand
        Dim DbDataReader As OleDbDataReader
        Dim SqlStr As String = ""
        Dim dt As New DataTable
        Dim Status As String = ""
        Dim Ex As String = ""
        Try
            DbCon.ConnectionString = myappsettings.GetConnectionString()
            DbCon.Open()
            DbCmd.Connection = DbCon

            ' Each source adds a sale half, included only when its own balance is positive, and
            ' every source but pharmacy adds a refund half with negated amounts. Ord numbers the
            ' sources: 1 receipt, 2 Op, 3 Ip, 4 Billing, 5 Pharmacy. Partition By 1 puts all rows
            ' in one partition, so Sl runs 1..n in Ord, date, number and name order after
            ' grouping. LockStatus and Data are constant columns. These joins are inner, so items
            ' with no insurance link are excluded.
            SqlStr = "Select Row_Number() Over (Partition By 1 Order By Ord,Bmd_Date,Bm_No,Ptc_Name) Sl, Bmd_Date,Bm_No,Ptc_Name,Sum(Netamt) Netamt, Sum(Settled)  Settled," & _
                     "  Sum(Balance)  Balance,Insurance,Type,Ord,Bmc_Slno,0 LockStatus,Null Data From " & _
                     "( Select Rpd_Date Bmd_Date,Rp_No Bm_No,'Receipt' Type,Initcap(Ptc_Name) Ptc_Name, Nvl(Rpn_Credit,0) Netamt,Nvl(Rpn_Outcoll,0) Settled, " & _
                     "(Nvl(Rpn_Credit,0) + Nvl(Rpn_Ptpayable,0)) - Nvl(Rpn_Outcoll,0) Balance, Initcap(Inc_Desc) Insurance,1 Ord,Rpc_Slno Bmc_Slno From Receiptmast,Patinsurance,Insurancemaster Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.In_Code = Insurancemaster.In_Code And Nvl(Rpc_Cancel,'N') = 'N' And Rp_No = ? And Rpc_Cacr = 'R' And Receiptmast.Cu_Code = ? And " & _
                     "(Nvl(Rpn_Credit,0) + Nvl(Rpn_Ptpayable,0)) - Nvl(Rpn_Outcoll,0) > 0 " & _
                     "Union All " & _
                     "Select Receiptmast.Rpd_Date Bmd_Date,Receiptmast.Rp_No Bm_No,'Receipt' Type,Initcap(Ptc_Name) Ptc_Name, Nvl(Rpn_Rtcredit,0) * -1 Netamt,0 Settled,Nvl(Rpn_Rtcredit,0) * -1 Balance, Initcap(Inc_Desc) Insurance,1 Ord,Receiptmast.Rpc_Slno Bmc_Slno From Receiptmast,Patinsurance,Insurancemaster,Refundreceiptmast Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.In_Code = Insurancemaster.In_Code And Receiptmast.Rpc_Slno = Refundreceiptmast.Rpc_Slno And Nvl(Rpc_Cancel,'N') = 'N' And Nvl(Rfc_Cancel,'N') = 'N' And Receiptmast.Rp_No = ? And Rpc_Cacr = 'R' And Rfc_Cacr = 'R' And Receiptmast.Cu_Code = ? And Refundreceiptmast.Rfc_Cu_Code = ? " & _
                     "Union All " & _
                     "Select Opd_Date Bmd_Date,Op_No Bm_No,'Op' Type,Initcap(Patient.Ptc_Ptname) Ptc_Name, Nvl(Opn_Credit,0) Netamt,Nvl(Opn_Crrecvd,0) Settled, Nvl(Opn_Credit,0) - Nvl(Opn_Crrecvd,0) Balance, Initcap(Inc_Desc) Insurance,2 Ord,Opc_Slno Bmc_Slno From Opbillmast,Patinsurance,Insurancemaster,Patient Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.In_Code = Insurancemaster.In_Code And Opbillmast.Pt_No = Patient.Pt_No And Op_No = ? And Nvl(Opn_Cancel,'N') = 'N' And Opc_Cacr = 'R' And Opbillmast.Cu_Code = ? And " & _
                     "Nvl(Opn_Credit,0) - Nvl(Opn_Crrecvd,0) > 0 " & _
                     "Union All " & _
                     "Select Opbillmast.Opd_Date Bmd_Date,Opbillmast.Op_No Bm_No,'Op' Type,Initcap(Patient.Ptc_Ptname) Ptc_Name, Nvl(Ron_Credit,0) * -1 Netamt,0 Settled, Nvl(Ron_Credit,0) * -1 Balance, Initcap(Inc_Desc) Insurance,2 Ord,Opbillmast.Opc_Slno Bmc_Slno From Opbillmast,Patinsurance,Insurancemaster,Patient,Opbillrefundmast Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.In_Code = Insurancemaster.In_Code And Opbillmast.Pt_No = Patient.Pt_No And Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno And Opbillmast.Op_No = ? And Nvl(Opn_Cancel,'N') = 'N' And Nvl(Roc_Cancel,'N') = 'N' And Opc_Cacr = 'R' And Roc_Cacr = 'R' And Opbillmast.Cu_Code = ? " & _
                     "Union All " & _
                     "Select Disbillmast.Dmd_Date Bmd_Date,Dm_No Bm_No,'Ip' Type,Initcap(Patient.Ptc_Ptname) Ptc_Name, Nvl(Dmn_Credit,0) Netamt,Nvl(Dmn_Crrecvd,0) Settled, Nvl(Dmn_Credit,0) - Nvl(Dmn_Crrecvd,0) Balance, Initcap(Inc_Desc) Insurance,3 Ord,Disbillmast.Dmc_Slno Bmc_Slno From Disbillmast,Patinsurance,Insurancemaster,Patient,Ipadmiss Where Disbillmast.Ip_No = Ipadmiss.Ip_No And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.In_Code = Insurancemaster.In_Code And Disbillmast.Pt_No = Patient.Pt_No And Dm_No = ? And Nvl(Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Disbillmast.Cu_Code = ? And " & _
                     "Nvl(Dmn_Credit,0) - Nvl(Dmn_Crrecvd,0) > 0 " & _
                     "Union All " & _
                     "Select Disbillmast.Dmd_Date Bmd_Date,Disbillmast.Dm_No Bm_No,'Ip' Type,Initcap(Patient.Ptc_Ptname) Ptc_Name, Nvl(Rin_Credit,0) * -1 Netamt,0 Settled,Nvl(Rin_Credit,0) * -1 Balance, Initcap(Inc_Desc) Insurance,3 Ord,Disbillmast.Dmc_Slno Bmc_Slno From Disbillmast,Patinsurance,Insurancemaster,Patient,Ipadmiss,Iprefundmast Where Disbillmast.Ip_No = Ipadmiss.Ip_No And Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.In_Code = Insurancemaster.In_Code And Disbillmast.Pt_No = Patient.Pt_No And Disbillmast.Dmc_Slno = Iprefundmast.Dmc_Slno And Disbillmast.Dm_No = ? And Nvl(Dmc_Cancel,'N') = 'N' And Nvl(Ric_Cancel,'N') = 'N' And Disbillmast.Dmc_Cacr = 'R' And Iprefundmast.Ric_Cacr = 'R' And Disbillmast.Cu_Code = ? And Iprefundmast.Cu_Code = ? " & _
                     "Union All " & _
                     "Select Bmd_Date,Bm_No,'Billing' Type,Initcap(Ptc_Name) Ptc_Name, Nvl(Bmn_Credit,0) Netamt,Nvl(Bmn_Outcoll,0) Settled, (Nvl(Bmn_Credit,0)+Nvl(Rpn_Ptpayable,0))-Nvl(Bmn_Outcoll,0) Balance, Initcap(Inc_Desc) Insurance,4 Ord,Bmc_Slno From Billmast,Patinsurance,Insurancemaster Where Billmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.In_Code = Insurancemaster.In_Code And Nvl(Bmc_Cancel,'N') = 'N' And Bm_No = ? And Bmc_Cacr = 'R' And " & _
                     "(Nvl(Bmn_Credit,0)+Nvl(Rpn_Ptpayable,0))-Nvl(Bmn_Outcoll,0) > 0 And Billmast.Cu_Code = ? " & _
                     "Union All " & _
                     "Select Bmd_Date,Bm_No,'Billing' Type,Initcap(Ptc_Name) Ptc_Name, Nvl(Bmn_Rtcredit,0) * -1 Netamt,0 Settled, Nvl(Bmn_Rtcredit,0) * -1 Balance, Initcap(Inc_Desc) Insurance,4 Ord,Billmast.Bmc_Slno From Billmast,Patinsurance,Insurancemaster,Refundbillmast Where Billmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.In_Code = Insurancemaster.In_Code And Billmast.bmc_Slno = Refundbillmast.Bmc_Slno And Nvl(Bmc_Cancel,'N') = 'N' And Nvl(Rfc_Cancel,'N') = 'N' And Billmast.Bm_No = ? And Bmc_Cacr = 'R' And Rfc_Cacr = 'R' And Billmast.Cu_Code = ? And Refundbillmast.Rfc_Cu_Code = ? " & _
                     "Union All " & _
                     "Select Bmd_Date,Bm_No,'Pharmacy' Type,Initcap(Hoc_Ptname) Ptc_Name, Nvl(Bmn_Credit,0) Netamt,(Bmn_Mretamt + Bmn_Outcoll) Settled, ((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) - (Bmn_Mretamt + Bmn_Outcoll)) Balance, Initcap(Inc_Desc) Insurance,5 Ord,Bmc_Slno From Pbillmast,Patinsurance,Insurancemaster Where Pbillmast.Ins_Slno = Patinsurance.Ins_Slno And Patinsurance.In_Code = Insurancemaster.In_Code And Nvl(Bmc_Cancel,'N') = 'N' And Bm_No = ? And Bmc_Cacr = 'R' " & _
                     "And ((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) - (Bmn_Mretamt + Bmn_Outcoll)) > 0 And Pbillmast.Cu_Code = ? ) " & _
                     "Group By Bmd_Date,Bm_No,Ptc_Name,Insurance,Type,Ord,Bmc_Slno " & _
                     "Having Sum(Balance) > 0"

            ' Supplies 21 values in marker order: receipt (bill, customer), receipt refund (bill,
            ' customer, customer), Op (bill, customer), Op refund (bill, customer), Ip (bill,
            ' customer), Ip refund (bill, customer, customer), billing (bill, customer), billing
            ' refund (bill, customer, customer), pharmacy (bill, customer). Adding or removing a ?
            ' in the SQL needs the same change at the same position here. If() binds Nothing as an
            ' empty string.
            For Each ParamValue As String In New String() {If(billNo, ""), If(CuCode, ""), If(billNo, ""), If(CuCode, ""), If(CuCode, ""), _
                                                            If(billNo, ""), If(CuCode, ""), If(billNo, ""), If(CuCode, ""), _
                                                            If(billNo, ""), If(CuCode, ""), If(billNo, ""), If(CuCode, ""), If(CuCode, ""), _
                                                            If(billNo, ""), If(CuCode, ""), If(billNo, ""), If(CuCode, ""), If(CuCode, ""), _
                                                            If(billNo, ""), If(CuCode, "")}
                DbCmd.Parameters.AddWithValue("?", ParamValue)
            Next

            ' The query text is set after binding; only the match between the parameter order and
            ' the marker order matters.
            DbCmd.CommandText = SqlStr
            DbDataReader = DbCmd.ExecuteReader()
            Using DbDataReader
                dt.Load(DbDataReader)
            End Using
            DbCon.Close()
            ' The result may hold several rows, one per source and bill serial, because the same
            ' number can exist in different sources.
            Return dt
        Catch Ex1 As Exception
            If DbTrans IsNot Nothing Then DbTrans.Rollback()
            myappsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex1.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex1, "", "")
            ' As in CheckInvoiceEntry, failures are logged and surface only as Nothing.
            Return Nothing
        Finally
            DbCmd.Dispose()
            DbCon.Dispose()
        End Try
    End Function
#End Region

End Class
