' Data-access routines for receipt collections and reimbursement mailing, run through OleDb. Each
' public method opens its own connection from AppSettings, builds SQL text with positional ?
' placeholders, and binds each value in the order its placeholder is appended. It then returns a
' DataTable, a scalar or a success flag. When the session's CentralHospital value is "Y", most
' queries gain an MH_CODE clause bound to the session HoCode, which limits rows to one branch;
' GetReceiptdetl binds its MhCode argument instead. ReceiptCollectionCancel is the only method
' that writes: in one transaction it reads the receipt master, writes an audit row, lowers the
' patient's credit limit and flags the receipt cancelled. Failures are logged through
' AppSettings.SaveTextToFile and returned as Nothing, 0 or False rather than thrown.
Imports System.Data.OleDb
Imports System.Web
Partial Public Class InsuranceDAL
   
#Region "Reimbursment"
#End Region


#Region "Receiptdetl"

    ''' <summary>
    ''' Returns name, address, phone, email and mobile rows for patients who have at least one
    ''' reimbursement master row, joined on PT_NO. DISTINCT collapses the repeats that appear when
    ''' one patient has several reimbursement rows. An empty pt_no returns every such patient; a
    ''' non-empty one narrows the result to that patient.
    ''' </summary>
    Public Function GetMailDetailsForReimbursement(Optional ByVal pt_no As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim oCon As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataSet As New DataSet
        Try
            oCon.ConnectionString = AppSettings.GetConnectionString()
            oCon.Open()
            oCommand.Connection = oCon


            Dim strRec As String
            ' Session value is read once and compared with "Y" below to decide whether the branch
            ' clause and its parameter are added.
            Dim CentralHospital = HttpContext.Current.Session("CentralHospital")

            strRec = "SELECT DISTINCT PTC_PTNAME, "
            strRec += "  PTC_LOADD1 ADD1, "
            strRec += "  PTC_LOADD2 ADD2, "
            strRec += "  PATIENT.PTC_PRPHONE, "
            strRec += "  PTC_EMAIL EMAIL, "
            strRec += "  PTC_MOBILE MOB"
            strRec += "   FROM PATIENT, "
            strRec += "  INS_REIMBURSMENTMAST "
            strRec += "  WHERE INS_REIMBURSMENTMAST.PT_NO=PATIENT.PT_NO  "


            ' The clause and its parameter are appended together because OleDb binds ? markers by
            ' position, not by name, so the SQL text and the Parameters list must grow in step.
            If pt_no.Length > 0 Then
                strRec += "  AND  INS_REIMBURSMENTMAST.PT_NO=? "
                oCommand.Parameters.AddWithValue("?", pt_no)
            End If
            '   '***************** Security : Branch Code *********************************'
            If CentralHospital = "Y" Then
                ' The branch clause comes after the optional patient clause, matching the order in
                ' which its trimmed HoCode parameter is added.
                strRec += "  AND MH_CODE                     = ?"
                oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
            End If

            oCommand.CommandText = strRec
            Using dr As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dr)
            End Using
            oCon.Close()
            Return oDataTable
        Catch ex As Exception
            ' Logs the class and method name, the exception message and the request's raw URL,
            ' then returns Nothing, so callers must test for Nothing instead of catching.
            AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally disposes the command and connection on both paths; the Close inside Try runs
            ' only on success.
            oCommand.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts non-cancelled detail rows, meaning RCC_CANCEL is null or 'N', for one receipt serial
    ''' number; a null RCCSLno is bound as an empty string. On any exception the catch returns 0,
    ''' which a caller cannot tell apart from a serial with no live detail rows.
    ''' </summary>
    Public Function GetReceiptdetlcount(ByVal receiptno As String, ByVal customer As String, ByVal counter As String, ByVal RCCSLno As String) As Integer
        Dim AppSettings As New AppSettings
        Dim oCon As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataSet As New DataSet
        Try
            oCon.ConnectionString = AppSettings.GetConnectionString()
            oCon.Open()
            oCommand.Connection = oCon
            Dim nCount As Integer
            Dim strRec As String
            Dim CentralHospital = HttpContext.Current.Session("CentralHospital")
            strRec = "select count(RCC_SLNO) as count from RECPCOLLECTIONDETL where RCC_SLNO=? and nvl(RCC_CANCEL,'N')='N' "
            oCommand.Parameters.AddWithValue("?", If(RCCSLno, ""))
            '   '***************** Security : Branch Code *********************************'
            If CentralHospital = "Y" Then
                strRec += "  AND MH_CODE                     = ? "
                oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            oCommand.CommandText = strRec
            ' COUNT always yields exactly one row, so ExecuteScalar returns a number, which
            ' converts implicitly to Integer.
            nCount = oCommand.ExecuteScalar()
            oCon.Close()
            Return nCount
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oCommand.Dispose()
            oCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Cancels one receipt collection in a single transaction. It reads the master row, inserts an
    ''' APPLOG audit row, lowers the patient's active credit limit by recpAmount and marks the
    ''' master cancelled. It returns True only after the commit; any exception, including no
    ''' matching master row, returns False without committing.
    ''' </summary>
    Public Function ReceiptCollectionCancel(ByVal receiptno As String, ByVal customer As String, ByVal counter As String, ByVal RCCSlno As String, ByVal PatientNo As String, ByVal recpAmount As Double) As Boolean
        Dim AppSettings As New AppSettings
        Dim oCon As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataSet As New DataSet
        Dim oDataAdapter As New OleDbDataAdapter
        Dim strExe As String
        Dim ds, ds1, ds2 As New DataSet
        Dim time As String
        Dim storeuser As String = ""
        Dim user, username As String
        Dim strcu As String
        Dim dept As String = ""
        Dim transaction As OleDbTransaction
        user = ""
        time = ""
        storeuser = ""
        strcu = ""
        Dim Rc_no As String = ""
        Dim advance As String = ""
        Dim Cu_Code As String = ""
        Dim uscode As String = ""
        Dim module1 As String = ""
        Dim creditLimitchange As Double = 0

        Dim classFun As New ClassDbFunctions
        Try
            oCon.ConnectionString = AppSettings.GetConnectionString()
            oCon.Open()
            oCommand.Connection = oCon
            ' Every statement below runs on this transaction through the shared command, so none
            ' of the writes become permanent until the final Commit.
            transaction = oCon.BeginTransaction()
            oCommand.Transaction = transaction
            '   '***************** Security : Branch Code *********************************'
            Dim CentralHospital = HttpContext.Current.Session("CentralHospital")
            ' Fetches the receipt number, creating user and receipt date of the master row that
            ' matches the serial, customer and counter; these values feed the audit row. If
            ' nothing matches, Rows(0) below throws and the method returns False before any write.
            strExe = "Select Rc_No,Us_Code,Rcd_Date From Recpcollectionmast Where Rcc_Slno = ? And Cu_Code = ? And Cn_Code = ? "
            oCommand.Parameters.AddWithValue("?", If(RCCSlno, ""))
            oCommand.Parameters.AddWithValue("?", If(customer, ""))
            oCommand.Parameters.AddWithValue("?", If(counter, ""))
            If CentralHospital = "Y" Then
                strExe += "And Mh_Code = ? "
                oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            oCommand.CommandText = strExe
            Using dr As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dr)
            End Using
            ' Clear is needed between statements because the same command is reused with
            ' positional placeholders; values left over would bind to the next statement's
            ' markers.
            oCommand.Parameters.Clear()
            ' Audit values line up with the 13 columns: module 'IN', SYSDATE, document number,
            ' document date, type, an empty before-image and action 'C'. They continue with the
            ' after-text 'CANCEL RECEIPT', an empty PT_NO, the session user as US_CODE, the
            ' receipt's original Us_Code as Created_Us_Code, the reason and a single-space
            ' DA_CODE.
            strExe = " INSERT INTO APPLOG ( "
            strExe += "   APC_MODULE, APD_DATE,  "
            strExe += "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
            strExe += "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
            strExe += "   PT_NO, US_CODE,Created_Us_Code, APC_REASON,  "
            strExe += "   DA_CODE)  "
            strExe += "VALUES ("
            strExe += " 'IN', "
            strExe += " SYSDATE , "
            strExe += " ?, "
            oCommand.Parameters.AddWithValue("?", oDataTable.Rows(0)("Rc_No"))
            ' GetDateString formats the receipt date as dd/MM/yyyy text and to_date parses it back
            ' with the matching mask, so only the date part reaches APD_DOCDATE.
            strExe += "to_date( '" & classFun.GetDateString(oDataTable.Rows(0)("Rcd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy'),"
            strExe += " 'Receipt Collection', "
            strExe += " '', "
            strExe += " 'C', "
            strExe += " 'CANCEL RECEIPT', "
            strExe += " '', "
            strExe += " ? , "
            oCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
            strExe += " ?, "
            oCommand.Parameters.AddWithValue("?", oDataTable.Rows(0)("Us_Code"))
            strExe += " 'Receipt Cancellation', "
            strExe += " ' ') "

            oCommand.CommandText = strExe
            oCommand.ExecuteNonQuery()
            oCommand.Parameters.Clear()

            ' The credit-limit step runs only for a non-empty PatientNo. It always filters by the
            ' session HoCode, whether or not CentralHospital is "Y", and matches only rows whose
            ' credit_status is null or 'N'.
            If PatientNo.Length > 0 Then
                strExe = "SELECT nvl(CREDIT_LIMIT,0)  FROM OPCREDITLIMIT WHERE PT_NO=? AND CU_CODE =? and nvl(credit_status,'N')='N' and OPC_MHCODE=? "
                oCommand.Parameters.AddWithValue("?", PatientNo)
                oCommand.Parameters.AddWithValue("?", If(customer, ""))
                oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
                oCommand.CommandText = strExe
                ' With no matching row ExecuteScalar returns Nothing, which converts to 0 and
                ' skips the update; nvl turns a null limit into 0 as well.
                creditLimitchange = oCommand.ExecuteScalar
                oCommand.Parameters.Clear()
                ' Example: a limit of 10000 and a recpAmount of 2500 write 7500, while a limit of
                ' 0 or less is left unchanged. The new value is computed in .NET and written into
                ' the SQL text; the keys stay bound parameters.
                If creditLimitchange > 0 Then
                    strExe = "UPDATE OPCREDITLIMIT SET CREDIT_LIMIT= " & creditLimitchange - recpAmount & " WHERE PT_NO=? AND CU_CODE =? and nvl(credit_status,'N')='N' and OPC_MHCODE=? "
                    oCommand.Parameters.AddWithValue("?", PatientNo)
                    oCommand.Parameters.AddWithValue("?", If(customer, ""))
                    oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
                    oCommand.CommandText = strExe
                    oCommand.ExecuteNonQuery()
                    oCommand.Parameters.Clear()
                End If
            End If

            ' Marks the master row 'C'. GetReceiptdetl keeps only masters whose RCC_CANCEL is null
            ' or 'N', so the receipt drops out of its results.
            strExe = "Update  RECPCOLLECTIONMAST set RCC_CANCEL='C' where RCC_SLNO=? and CU_CODE=? and CN_CODE=? "
            oCommand.Parameters.AddWithValue("?", If(RCCSlno, ""))
            oCommand.Parameters.AddWithValue("?", If(customer, ""))
            oCommand.Parameters.AddWithValue("?", If(counter, ""))
            '   '***************** Security : Branch Code *********************************'
            If CentralHospital = "Y" Then
                strExe += "  AND MH_CODE                     = ? "
                oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
            End If

            oCommand.CommandText = strExe
            oCommand.ExecuteNonQuery()
            ' Commit is reached only after all four statements succeed. An exception skips it, and
            ' the connection is then disposed with the work uncommitted.
            transaction.Commit()
            oCon.Close()
            Return True
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Looks up the receipt serial (RCC_SLNO) for a receipt number, limited to the session branch
    ''' when CentralHospital is "Y". ExecuteScalar reads the first column of the first row, so
    ''' several matches yield only one serial, and no match yields Nothing.
    ''' </summary>
    Public Function GetReceiptslno(ByVal receiptno As String) As String
        Dim AppSettings As New AppSettings
        Dim oCon As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataSet As New DataSet
        Try
            oCon.ConnectionString = AppSettings.GetConnectionString()
            oCon.Open()
            oCommand.Connection = oCon
            Dim count As String
            Dim strRec As String
            Dim CentralHospital = HttpContext.Current.Session("CentralHospital")
            strRec = "select nvl(RCC_SLNO,'')RCC_SLNO from RECPCOLLECTIONMAST where RC_NO=? "
            oCommand.Parameters.AddWithValue("?", If(receiptno, ""))
            '   '***************** Security : Branch Code *********************************'
            If CentralHospital = "Y" Then
                strRec += "  AND MH_CODE                     = ? "
                oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            oCommand.CommandText = strRec
            count = oCommand.ExecuteScalar()
            oCon.Close()
            Return count
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oCon.Dispose()
        End Try
    End Function
      
    ''' <summary>
    ''' Searches non-cancelled receipt masters within an inclusive day range, joined to customer,
    ''' counter and user, and outer-joined to bank. A text filter is added only when its argument is
    ''' non-empty, and an optional date filter only when its argument is not left at the Date
    ''' default. Rows are numbered SlNo 1, 2, 3 and so on in RC_NO order.
    ''' </summary>
    Public Function GetReceiptdetl(ByVal receiptno As String, ByVal customer As String, ByVal fdate As Date, ByVal tdate As Date, ByVal counter As String, ByVal ccashvalue As String, ByVal cashamt As String, ByVal chqno As String, ByVal chqvalue As String, ByVal chqamt As String, ByVal rfrno As String, ByVal bankvalue As String, ByVal bankamt As String, ByVal deposbank As String, Optional ByVal rfnddate As Date = Nothing, Optional ByVal chqdate As Date = Nothing, Optional ByVal banktrans As Date = Nothing, Optional ByVal MhCode As String = "", Optional ByVal PatientNo As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim oCon As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataSet As New DataSet
        Try
            oCon.ConnectionString = AppSettings.GetConnectionString()
            oCon.Open()
            oCommand.Connection = oCon

            Dim strRec As String
            Dim CentralHospital = HttpContext.Current.Session("CentralHospital")
            strRec = "SELECT ROW_NUMBER ()  OVER (order by RC_NO) SlNo, RC_NO,RCC_SLNO, "
            strRec += "  to_char(RCD_DATE,'dd/MM/yyyy') RCD_DATE, "
            strRec += "  RECPCOLLECTIONMAST.CU_CODE, Initcap(USERS.USC_NAME) USC_NAME, "
            strRec += " initcap(CUC_NAME)CUC_NAME, "
            strRec += "  nvl(RCN_CASH,'0')RCN_CASH, "
            strRec += "  nvl(RCN_CHK,'0')RCN_CHK, "
            strRec += "  nvl(RCN_DD,'0')RCN_DD, "
            strRec += "  nvl(RCN_CARD,'0')RCN_CARD, "
            strRec += "  nvl(RCN_NEFT,'0')RCN_NEFT, "
            ' Balance is the total received minus the total applied and refunded. Example: cash
            ' 500 and card 200, with Rcn_Amount 600 and Rfn_Cash 50, give 700 − 650 = 50.
            strRec += " ((Nvl(Rcn_Cash,0) + Nvl(Rcn_Chk,0) + Nvl(Rcn_Dd,0) + Nvl(Rcn_Card,0) + NVL(RCN_NEFT,0) ) - "
            strRec += " ( Nvl(Rcn_Amount,0) + Nvl(Rcn_Etcamt,0) + Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0) ) ) Balance, "
            strRec += " to_char(RCD_CHQDDDATE,'dd/MM/yyyy') RCD_CHQDDDATE,"
            strRec += " nvl(RCC_CHQDDNO,'')RCC_CHQDDNO,"
            strRec += "nvl(RCC_ACCNO,'')RCC_ACCNO,"
            strRec += "nvl(RCC_BANK,'') RCC_BANK,"
            strRec += "nvl(BKC_DESC,'') BKC_DESC,"
            strRec += "nvl(RCC_NEFTREFNO,'')RCC_NEFTREFNO,"
            strRec += "to_char(RCD_NEFTDATE,'dd/MM/yyyy') RCD_NEFTDATE,"
            strRec += "nvl(RCC_NEFTBANK,'') RCC_NEFTBANK,"
            strRec += "nvl(RCC_HOSBKCCODE,'') RCC_HOSBKCCODE,"
            strRec += "nvl(RCC_CRNAME,'') RCC_CRNAME,"
            strRec += "nvl(BP_CODE,'') BP_CODE,"
            strRec += "nvl(SW_CODE,'') SW_CODE,"
            strRec += "nvl(DA_CODE,'') DA_CODE,"
            strRec += "nvl(DC_CODE,'') DC_CODE,"
            strRec += "  nvl(RECPCOLLECTIONMAST.CN_CODE,'')CN_CODE, "
            strRec += " initcap(OPCOUNTER.CNC_DESC)CNC_DESC , nvl(RECPCOLLECTIONMAST.RCC_PATIENTADVANCE,'N')PATIENTADVANCE,"
            strRec += " RCC_PTNO ,RCC_REMARKS,RFC_USER , NVL(RCC_DOCATTACH,'N') FILEATTACH "
            strRec += "FROM RECPCOLLECTIONMAST,CUSTOMER,OPCOUNTER,USERS,BANKMAST  "
            strRec += "WHERE RECPCOLLECTIONMAST.CU_CODE=CUSTOMER.CU_CODE "
            strRec += " AND OPCOUNTER.CN_CODE=RECPCOLLECTIONMAST.CN_CODE "
            ' (+) is Oracle outer-join syntax, so receipts with no hospital bank code, or one with
            ' no BANKMAST match, still appear with BKC_DESC null.
            strRec += " AND BANKMAST.BKC_CODE(+)=RECPCOLLECTIONMAST.RCC_HOSBKCCODE "
            strRec += " AND RECPCOLLECTIONMAST.US_CODE=USERS.US_CODE "
            strRec += " AND nvl(RECPCOLLECTIONMAST.RCC_CANCEL,'N')='N' "
            ' Filters are appended in a fixed order, and each parameter is added right after its
            ' clause so the positional ? list stays aligned with the SQL text.
            If counter <> "" Then
                strRec += " and  RECPCOLLECTIONMAST.CN_CODE =? "
                oCommand.Parameters.AddWithValue("?", counter)
            End If
            If customer <> "" Then
                strRec += "AND RECPCOLLECTIONMAST.CU_CODE  =? "
                oCommand.Parameters.AddWithValue("?", customer)
            End If
            If receiptno <> "" Then
                strRec += "AND RC_NO  = ? "
                oCommand.Parameters.AddWithValue("?", receiptno)
            End If
            If chqno <> "" Then
                strRec += "AND rcc_chqddno   =? "
                oCommand.Parameters.AddWithValue("?", chqno)
            End If
            If rfrno <> "" Then
                strRec += "AND rcc_neftrefno   =? "
                oCommand.Parameters.AddWithValue("?", rfrno)
            End If
            If cashamt <> "" Then
                ' The operator comes from ComparisonOperator, which lets only listed symbols into
                ' the SQL text; the amount itself stays a bound parameter.
                strRec += "AND rcn_cash    " & ComparisonOperator(ccashvalue) & "? "
                oCommand.Parameters.AddWithValue("?", cashamt)
            End If
            If chqamt <> "" Then
                strRec += "AND rcn_chk    " & ComparisonOperator(chqvalue) & " ? "
                oCommand.Parameters.AddWithValue("?", chqamt)
            End If
            If bankamt <> "" Then
                strRec += "AND rcn_neft   " & ComparisonOperator(bankvalue) & "  ? "
                oCommand.Parameters.AddWithValue("?", bankamt)
            End If
            ' An omitted optional Date equals Nothing (Date.MinValue), so this test is what makes
            ' the filter optional. The value uses a 12-hour clock with AM/PM in the invariant
            ' culture to fit the hh:mi:ss AM mask. The match includes the time part, so a
            ' date-only value matches only midnight.
            If rfnddate <> Nothing Then
                strRec += "AND rfd_date= To_Date('" & rfnddate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM')"
            End If
            If banktrans <> Nothing Then
                strRec += "AND rcd_neftdate= To_Date('" & banktrans.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM')"
            End If
            If chqdate <> Nothing Then
                strRec += "AND rcd_chqdddate= To_Date('" & chqdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM')"
            End If
            If deposbank <> "" Then
                strRec += "AND RCC_HOSBKCCODE   =? "
                oCommand.Parameters.AddWithValue("?", deposbank)
            End If
            ' fdate counts from 00:00:00 and tdate runs through 23:59:59, so passing the same day
            ' for both returns that whole day.
            strRec += "AND RCD_DATE >= To_Date('" & Format(fdate, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strRec += "AND RCD_DATE<=To_Date('" & Format(tdate, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            '   '***************** Security : Branch Code *********************************'
            If CentralHospital = "Y" Then
                ' Unlike the other methods, the branch value comes from the MhCode argument, not
                ' the session; a null MhCode binds as an empty string.
                strRec += "  AND MH_CODE        = ? "
                oCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            End If
            ' The patient clause follows the branch clause, matching the position of its
            ' parameter.
            If PatientNo <> "" Then
                strRec += " AND RECPCOLLECTIONMAST.RCC_PTNO   =? "
                oCommand.Parameters.AddWithValue("?", PatientNo)
            End If
            strRec += " order by RC_NO "
            oCommand.CommandText = strRec
            Using dr As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dr)
            End Using
            oCon.Close()
            Return oDataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the comparison operators allowed for the amount filters. Input is trimmed first, so "
    ''' &gt;= " returns "&gt;=". Anything else, including Nothing, empty text or "LIKE", falls back
    ''' to "=".
    ''' </summary>
    Private Shared Function ComparisonOperator(ByVal value As String) As String
        Dim op As String = If(value, "").Trim()
        Select Case op
            Case "=", "<", ">", "<=", ">=", "<>", "!="
                Return op
            Case Else
                Return "="
        End Select
    End Function
     
    ''' <summary>
    ''' Gathers print data for one bill: detail rows whose MODULESLNO equals billno, joined to their
    ''' master by RCC_SLNO and to the patient by the detail's pt_no. A non-empty receiptno adds a
    ''' filter on the master's RCC_SLNO, so callers pass a serial number there, not an RC_NO.
    ''' </summary>
    Public Function PrintCashCollection(ByVal receiptno As String, ByVal billno As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim oCon As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim oDataSet As New DataSet
        Dim strRec As String
        Try
            oCon.ConnectionString = AppSettings.GetConnectionString()
            oCon.Open()
            oCommand.Connection = oCon
            '   '***************** Security : Central Hospital *********************************'
            Dim CentralHospital = HttpContext.Current.Session("CentralHospital")
            ' strRec starts as Nothing; VB string concatenation treats Nothing as empty, so the
            ' first += leaves just the SELECT text.
            strRec += "SELECT patient.pt_no ptno, "
            strRec += "  patient.PTC_PTNAME ptcname, "
            strRec += "  patient.PTN_YEARAGE age, "
            strRec += "  patient.PTC_SEX sex, "
            strRec += "  PTC_LOADD1, "
            strRec += "  PTC_LOADD2, "
            strRec += "  PTC_LOADD3, "
            strRec += "  PTC_LOADD4, "
            strRec += "  RECPCOLLECTIONdetl.RCD_DATE receiptdate, "
            strRec += "  RCN_CASH, "
            strRec += "  RCN_CHK, "
            strRec += "  RCN_DD, "
            strRec += "  RCN_CARD, "
            strRec += "  RCN_NEFT, "
            strRec += "  RECPCOLLECTIONdetl.RCN_AMOUNT, "
            strRec += "  RCD_CHQDDDATE, "
            strRec += "  RCC_CHQDDNO, "
            strRec += "  RCC_ACCNO, "
            strRec += "  RCC_NEFTREFNO, "
            strRec += "  RCD_NEFTDATE, "
            strRec += " RECPCOLLECTIONmast.RC_NO,RECPCOLLECTIONdetl.RCC_REMARKS Remarks "
            strRec += "FROM RECPCOLLECTIONmast, "
            strRec += "  RECPCOLLECTIONdetl, "
            strRec += "  patient "
            strRec += "WHERE RECPCOLLECTIONdetl.pt_no  =patient.pt_no "
            strRec += "AND RECPCOLLECTIONmast.RCC_SLNO =RECPCOLLECTIONdetl.RCC_SLNO "
            ' The bill clause is always added, so its parameter is always first; the optional
            ' receipt and branch parameters follow in the order they are appended.
            strRec += "AND MODULESLNO                  =? "
            oCommand.Parameters.AddWithValue("?", If(billno, ""))
            If receiptno <> "" Then
                strRec += "AND RECPCOLLECTIONmast.RCC_SLNO   =? "
                oCommand.Parameters.AddWithValue("?", receiptno)
            End If
            '  '***************** Security : Branch Code *********************************'
            If CentralHospital = "Y" Then
                ' The branch clause is qualified with the detail table, so it checks the branch
                ' stored on each detail row.
                strRec += "  AND RECPCOLLECTIONdetl.MH_CODE                     = ? "
                oCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim())
            End If
            strRec += " order by RECPCOLLECTIONmast.RC_NO "
            oCommand.CommandText = strRec
            Using dr As OleDbDataReader = oCommand.ExecuteReader
                oDataTable.Load(dr)
            End Using
            oCon.Close()
            Return oDataTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oCon.Dispose()
        End Try
    End Function
#End Region
End Class
