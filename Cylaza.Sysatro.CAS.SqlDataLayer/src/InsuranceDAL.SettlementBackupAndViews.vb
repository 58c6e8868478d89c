' Receipt settlement queries run over OLE DB, plus maintenance of Transblcklog rows for a receipt
' screen. Each method opens its own connection from AppSettings.GetConnectionString, binds any
' filter with positional ? parameters, and loads the reader into a DataTable. Each method disposes
' its command and connection in Finally. Errors are logged through SaveTextToFile and the method
' returns Nothing. The logging reads HttpContext.Current.Request, so these methods expect to run
' inside a web request.
Imports System.Data.OleDb
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO


Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Declared without a return type, so it returns Object. Mode "S" returns a DataTable with one
    ''' LockCount row. Mode "D" deletes the matching rows, commits, and returns Nothing. A
    ''' unique-constraint error naming PR_TRANSBLCKLOG returns a message string instead. Callers
    ''' must therefore check the runtime type of the result.
    ''' </summary>
    Public Function BackupReceiptDetails(ByVal modul As String, ByVal pkSlno As String, ByVal mode As String)
        Dim appset As New AppSettings
        Dim SqlConn As New OleDbConnection
        Dim SqlCmd As New OleDbCommand
        Dim SqlTrans As OleDbTransaction
        Dim DtQuery As String = ""
        Dim dt As New DataTable

        Try
            SqlConn.ConnectionString = appset.GetConnectionString
            SqlConn.Open()
            SqlCmd.Connection = SqlConn
            ' The transaction is begun before the mode branch, so the "D" delete only becomes
            ' permanent at the Commit below.
            SqlTrans = SqlConn.BeginTransaction
            SqlCmd.Transaction = SqlTrans
            If mode = "S" Then
                ' Nvl around Count(*) guarantees a numeric LockCount even when nothing matches.
                ' Trc_Screen is compared with 'S' concatenated to modul, so modul "12" matches a
                ' stored screen of "S12".
                DtQuery = "Select Nvl(Count(*),0) LockCount From Transblcklog Where Trc_Pkslno = ? And Trc_Screen = 'S'||? And Trc_Module = 'WM'"
                SqlCmd.CommandText = DtQuery
                ' OLE DB ignores these parameter names and binds by position, so pkSlno must be
                ' added first and modul second here. If() turns a Nothing argument into an empty
                ' string.
                SqlCmd.Parameters.AddWithValue("@pkslno", If(pkSlno, ""))
                SqlCmd.Parameters.AddWithValue("@modul", If(modul, ""))
                Using dr As OleDbDataReader = SqlCmd.ExecuteReader()
                    dt.Load(dr)
                End Using
                SqlConn.Close()
                Return dt
            ElseIf mode = "D" Then
                DtQuery = "Delete From Transblcklog Where Trc_Module = 'WM' And Trc_Screen = 'S'||? And Trc_Pkslno = ?"
                SqlCmd.CommandText = DtQuery
                ' The delete's placeholders appear in the opposite order, screen first and then
                ' Pkslno, so the adds are reversed to match.
                SqlCmd.Parameters.AddWithValue("@modul", If(modul, ""))
                SqlCmd.Parameters.AddWithValue("@pkslno", If(pkSlno, ""))
                SqlCmd.ExecuteNonQuery()
            End If
            SqlTrans.Commit()
            SqlConn.Close()
        Catch ex As Exception
            ' Both the message and the search text are upper-cased before InStr, so the match on
            ' constraint text and name ignores case.
            If (InStr(UCase(ex.Message), "UNIQUE CONSTRAINT", CompareMethod.Text)) > 0 Then
                If (InStr(UCase(ex.Message), "PR_TRANSBLCKLOG", CompareMethod.Text)) > 0 Then
                    Dim str As String = "Already Another User Using the Invoice.."
                    Return str
                End If
            Else
                appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return Nothing
            End If
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns finished, uncancelled receipts whose net collected amount is positive. Chqamt adds
    ''' the cash, cheque, DD, card and NEFT collections and subtracts the cash, cheque, DD and card
    ''' refunds. For example, cash 500, cheque 300 and a cash refund of 100 give Chqamt 700, so the
    ''' row is kept. A fully refunded receipt nets 0 and is excluded. InvCount counts the receipt's
    ''' uncancelled detail lines.
    ''' </summary>
    Public Function GetFInalSettlementData(Optional ByVal recpno As String = "") As DataTable
        Dim appSet As New AppSettings
        Dim SqlConn As New OleDbConnection
        Dim SqlCmd As New OleDbCommand
        Dim dtQuery As String
        Dim dt As New DataTable
        Dim ds As New DataSet
        Dim strbschno As String

        Try
            SqlConn.ConnectionString = appSet.GetConnectionString
            SqlConn.Open()
            SqlCmd.Connection = SqlConn

            ' The filter text and its parameter are added together because the ? inside strbschno
            ' is the query's only placeholder. An empty recpno leaves the query unfiltered.
            If recpno <> "" Then
                strbschno = " and Recpcollectionmast.RC_NO = ? "
                SqlCmd.Parameters.AddWithValue("@recpno", recpno)
            Else
                strbschno = ""
            End If

            ' Row_Number partitioned by the constant 1 numbers the whole result as one sequence in
            ' Rcc_Slno order.
            dtQuery = "Select " _
                & "Row_Number() Over (Partition By 1 Order By Rcc_Slno) Slno, " _
                & "Rcc_Slno,Rc_No,Initcap(Cuc_Name) Cuc_Name, " _
                & "(Nvl(Rcn_Cash, 0) + Nvl(Rcn_Chk, 0) + Nvl(Rcn_Dd, 0) + Nvl(Rcn_Card, 0) + Nvl(Rcn_Neft,0)) - (Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0))  Chqamt, " _
                & " Nvl(Rcn_Amount,0)  Rcn_Amount, Nvl(Rcn_Etcamt,0)  Rcn_Etcamt, " _
                & " Nvl(Rcn_Discount,0)  Rcn_Discount, Nvl(Rcn_Disput,0) Rcn_Disput, Rcd_Date,Rcc_Chqddno," _
                & "(Select Count(*) From Recpcollectiondetl Where Recpcollectiondetl.Rcc_Slno = Recpcollectionmast.Rcc_Slno And Nvl(Rcc_Cancel,'N') = 'N') InvCount " _
                & "From Recpcollectionmast,Customer Where Recpcollectionmast.Cu_Code = Customer.Cu_Code " _
                & "And Nvl(Rcc_Cancel,'N') = 'N' And Nvl(Rcc_Finish,'N') = 'Y' " & strbschno _
                & " And (Nvl(Rcn_Cash, 0) + Nvl(Rcn_Chk, 0) + Nvl(Rcn_Dd, 0) + Nvl(Rcn_Card, 0) + Nvl(Rcn_Neft,0)) - (Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0)) > 0"

            SqlCmd.CommandText = dtQuery
            Using dr As OleDbDataReader = SqlCmd.ExecuteReader
                dt.Load(dr)
            End Using
            SqlConn.Close()

            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the Hoc_Procmarking flag with no WHERE clause, so the result has one row per Hospital
    ''' row. A null flag reads as 'N'.
    ''' </summary>
    Public Function GetHospitalMarking() As DataTable
        Dim appSet As New AppSettings
        Dim SqlConn As New OleDbConnection
        Dim SqlCmd As New OleDbCommand
        Dim dtQuery As String
        Dim dt As New DataTable
        Dim ds As New DataSet

        Try
            SqlConn.ConnectionString = appSet.GetConnectionString
            SqlConn.Open()
            SqlCmd.Connection = SqlConn

            dtQuery = "Select Nvl(Hoc_Procmarking,'N') ProcMarking From Hospital"
            SqlCmd.CommandText = dtQuery
            Using dr As OleDbDataReader = SqlCmd.ExecuteReader
                dt.Load(dr)
            End Using
            SqlConn.Close()

            Return dt
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the invoice lines of finished receipts, joined to the master, Patient and salutation
    ''' tables. Both the detail and master cancel flags must be 'N'. The joins are inner joins, so a
    ''' line whose patient or salutation row is absent is left out. An empty rccslno returns the
    ''' lines of all receipts.
    ''' </summary>
    Public Function GetSettlementInvoiceView(ByVal mode As String, ByVal rccslno As String) As DataTable
        Dim appset As New AppSettings
        Dim SqlConn As New OleDbConnection
        Dim SqlCmd As New OleDbCommand
        Dim DtQuery As String
        Dim dt As New DataTable
        Dim ds As New DataSet
        Dim strrccslno As String


        Try
            SqlConn.ConnectionString = appset.GetConnectionString
            SqlConn.Open()
            SqlCmd.Connection = SqlConn

            If rccslno <> "" Then
                strrccslno = " and Recpcollectiondetl.Rcc_Slno  = ? "
                SqlCmd.Parameters.AddWithValue("@rccslno", rccslno)
            Else
                strrccslno = ""
            End If
            ' DtQuery starts as Nothing, which VB string concatenation treats as empty, so the
            ' first += yields just this text.
            DtQuery += "SELECT Row_Number() Over (Partition BY 1 Order By Recpcollectiondetl.Rcd_Entereddate) Sl, "
            DtQuery += "  Recpcollectiondetl.Rcc_Slno,RECPCOLLECTIONDETL.RC_NO, "
            DtQuery += "  Recpcollectiondetl.Rcn_Sl, "
            DtQuery += "  Moduleslno, "
            DtQuery += "  Billno, "
            DtQuery += "  NVL(Recpcollectiondetl.Rcn_Amount,0) Rcn_Amount, "
            DtQuery += "  NVL(Recpcollectiondetl.Rcn_Pendamt,0) Rcn_Pendamt, "
            DtQuery += "  NVL(Recpcollectiondetl.Rcn_Extamt,0) Rcn_Extamt, "
            DtQuery += "  NVL(Recpcollectiondetl.Rcn_Disput,0) Rcn_Disput, "
            DtQuery += "  NVL(Recpcollectiondetl.Rdn_Discount,0) Rdn_Discount, "
            ' BalAmt repeats the pending amount under a second column name.
            DtQuery += "  NVL(Recpcollectiondetl.Rcn_Pendamt,0) BalAmt, "
            ' ClaimAmt is the sum of the paid, disputed, discounted and pending amounts. For
            ' example, 800 + 50 + 20 + 130 gives 1000, with BalAmt 130.
            DtQuery += "  (NVL(Recpcollectiondetl.Rcn_Amount,0) +  NVL(Recpcollectiondetl.Rcn_Disput,0) + NVL(Recpcollectiondetl.Rdn_Discount,0) + NVL(Recpcollectiondetl.Rcn_Pendamt,0)) ClaimAmt, "
            DtQuery += "  Recpcollectiondetl.Rcc_Remarks, "
            DtQuery += "  Recpcollectiondetl.Rjc_Reason, "
            DtQuery += "  Recpcollectiondetl.Billdate, "
            DtQuery += "  Initcap(Recpcollectiondetl.Ptc_Ptname) Ptc_Ptname, "
            DtQuery += "  Recpcollectionmast.Rcc_Finish, "
            DtQuery += "  Modules, "
            DtQuery += "   salutation.SAC_ALIAS "
            DtQuery += "FROM Recpcollectiondetl, "
            DtQuery += "  Recpcollectionmast, salutation,Patient "
            ' The optional Rcc_Slno filter is spliced in right after the master join. Its ? is the
            ' only placeholder, so the single parameter added above binds to it.
            DtQuery += "WHERE Recpcollectiondetl.Rcc_Slno = Recpcollectionmast.Rcc_Slno" & strrccslno & "            And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N'               And Nvl(Rcc_Finish,'N') = 'Y' " _
                & "  And Patient.PT_NO = Recpcollectiondetl.PT_NO     AND salutation.SA_CODE            = Patient.SA_CODE          And Nvl(Recpcollectionmast.Rcc_Cancel,'N') = 'N'"

            SqlCmd.CommandText = DtQuery
            Using dr As OleDbDataReader = SqlCmd.ExecuteReader
                dt.Load(dr)
            End Using
            SqlConn.Close()

            Return dt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCmd.Dispose()
            SqlConn.Dispose()
        End Try
    End Function
End Class
