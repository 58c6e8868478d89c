' Keeps outpatient credit limits in OPCREDITLIMIT and records refunds against collection receipts
' in RECPCOLLECTIONMAST, for the branch held in the session value "HoCode". A row counts as active
' while NVL(CREDIT_STATUS,'N') is 'N'. InsertCreditLimit, DeleteCreditLimit and GetCreditLimitData
' all filter on that same rule, and RefundReceiptMaster lowers the active limit by the refunded
' amounts. Each method opens its own OleDb connection from AppSettings and runs its writes in one
' transaction, so a data change and its APPLOG entry are committed together. Session and request
' details come from HttpContext.Current, so these methods need a live web request.
Imports System
Imports System.Data
Imports System.Data.OleDb

Imports System.Linq


Imports System.Web


Imports Cylaza.Sysatro.CAS.Core


Partial Public Class InsuranceDAL


    ''' <summary>
    ''' Saves one patient and customer credit limit as an upsert. A COUNT over the active rows
    ''' decides whether this is an edit or a new row, and either way an APPLOG entry is written.
    ''' When the DTO is Nothing, an empty transaction is committed and Nothing is returned.
    ''' </summary>
    Public Function InsertCreditLimit(Optional ByVal _OPCreditDTO As OpCreditDTO = Nothing) As OpCreditDTO
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction
        Dim sqlQuery As String = ""
        Dim ItemxString As String = ""
        Dim strSql As String = ""
        Dim SeqNo As Integer = 1
        Dim Scope_Identity As String = ""
        Dim Ack_No As String = ""
        Dim check As Integer
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            transaction = connection.BeginTransaction()
            cmd.Transaction = transaction
            If Not _OPCreditDTO Is Nothing Then
                With _OPCreditDTO
                    strSql = "    SELECT count(pt_no)"
                    ' The COUNT uses the same key as the later UPDATE: patient number, customer
                    ' code, active status and session branch. So a positive count means the UPDATE
                    ' has at least one row to change.
                    strSql = strSql & "     FROM OPCREDITLIMIT WHERE PT_NO='" & .PatientNo.Replace("'", "''") & "' and cu_code='" & .CustomerCode.Replace("'", "''") & "'  and NVL(CREDIT_STATUS,'N')='N' and OPC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                    cmd.CommandText = strSql
                    ' The COUNT value comes back as an Object and is converted implicitly to
                    ' Integer.
                    check = cmd.ExecuteScalar()
                    ' For example, if one active row exists for this patient, customer and branch,
                    ' check is 1 and the row is edited. If there are none, check is 0 and a new
                    ' row is inserted.
                    If check > 0 Then
                        strSql = "UPDATE OPCREDITLIMIT SET CREDIT_LIMIT = " & .CreditLimit & ","
                        strSql = strSql & " EDDATE= SYSDATE, US_CODE= '" & HttpContext.Current.Session("USERCODE") & "',"
                        ' Dates are formatted with the invariant culture in the same dd/MM/yyyy
                        ' pattern that TO_DATE parses. This keeps the server culture from changing
                        ' the stored value.
                        strSql = strSql & " FROM_DATE= TO_DATE('" & .fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') ,"
                        strSql = strSql & " TO_DATE= TO_DATE('" & .Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                        strSql = strSql & "  OPC_REMARKS='" & .Remarks.Replace("'", "''") & "'"
                        strSql = strSql & "  WHERE PT_NO= '" & .PatientNo.Replace("'", "''") & "'  "
                        strSql = strSql & "  AND CU_CODE ='" & Replace(.CustomerCode, "'", "''") & "' AND NVL(CREDIT_STATUS,'N')='N' and OPC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()
                        strSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        strSql += "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE  "
                        strSql += ", apc_mhcode,Apc_Reason,APC_MODULEFROM ) VALUES ( 'OP' , SYSDATE ,  "
                        ' Audit row for an edit, with action 'E'. With beforecreditlimit 5000 and
                        ' CreditLimit 8000, APC_BEFORE becomes '5000 Updated To' and APC_AFTER
                        ' becomes '8000'.
                        strSql = strSql & "'" & .PatientNo.Replace("'", "''") & "' ,SYSDATE, 'Patient Credit LImit' , '" & .beforecreditlimit & " Updated To' , 'E' , '" & .CreditLimit & "' ,  "
                        ' The branch is read here under "hocode" and in the WHERE clauses under
                        ' "HoCode". ASP.NET session keys ignore case, so both name the same value.
                        strSql = strSql & "'" & .PatientNo.Replace("'", "''") & "' , '" & HttpContext.Current.Session("USERCODE") & "' , '" & HttpContext.Current.Session("hocode") & "','" & .Remarks.Replace("'", "''") & "' ,'OP' )  "
                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()
                    Else


                        ' The new row gets CREDIT_STATUS 'N' explicitly, so the active-row filters
                        ' in this class find it straight away.
                        strSql = "INSERT INTO OPCREDITLIMIT (PT_NO,FROM_DATE,TO_DATE,CREDIT_LIMIT,CU_CODE,CREDIT_STATUS,US_CODE,OPC_MHCODE,OPC_REMARKS,EDDATE) "
                        strSql = strSql & " VALUES(" & "'" & Replace(.PatientNo, "'", "''") & "'," & "TO_DATE('" & .fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        strSql = strSql & " TO_DATE('" & .Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')," & _
                                            " " & .CreditLimit & "" & ",'" & Replace(.CustomerCode, "'", "''") & "'" & ",'N','" & HttpContext.Current.Session("USERCODE") & "'," & _
                                            " '" & HttpContext.Current.Session("hocode") & "','" & .Remarks.Replace("'", "''") & "',sysdate" & _
                                           ")"

                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()
                        strSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        strSql += "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE  "
                        strSql += ", apc_mhcode,Apc_Reason,APC_MODULEFROM ) VALUES ( 'OP' , SYSDATE ,  "
                        ' Audit row for a new limit, with action 'I'. The before text uses the
                        ' DTO's beforecreditlimit followed by ' Inserted To'.
                        strSql = strSql & "'" & Replace(.PatientNo, "'", "''") & "' ,SYSDATE, 'Patient Credit LImit' , '" & .beforecreditlimit & " Inserted To' , 'I' , '" & .CreditLimit & "' ,  "
                        strSql = strSql & "'" & Replace(.PatientNo, "'", "''") & "' , '" & HttpContext.Current.Session("USERCODE") & "' , '" & HttpContext.Current.Session("hocode") & "','" & .Remarks.Replace("'", "''") & "' ,'OP' )  "
                        cmd.CommandText = strSql
                        cmd.ExecuteNonQuery()
                    End If
                End With
            End If
            ' The commit comes after both the limit write and its APPLOG insert, so the two are
            ' stored together.
            transaction.Commit()
            connection.Close()
            Return _OPCreditDTO
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The error is logged with the request URL first, then rethrown as "Failed to Save"
            ' with the original exception kept as the inner exception.
            Throw New System.Exception("Failed to Save", ex)
        Finally
            ' The Finally block disposes the command and connection on every path, including the
            ' early Return and the rethrow.
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the active credit-limit rows for one patient and customer in the session branch. It
    ''' writes a 'D' APPLOG entry with an empty after value and an empty reason. The result is True
    ''' after the commit; on failure the error is logged and rethrown as "Failed to Delete".
    ''' </summary>
    Public Function DeleteCreditLimit(ByVal PatientNo As String, ByVal CustomerCode As String) As Boolean
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction
        Dim strSql As String = ""

        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            transaction = connection.BeginTransaction()
            cmd.Transaction = transaction
            strSql = "Delete from  OPCREDITLIMIT "
            strSql = strSql & "  WHERE PT_NO= '" & PatientNo.Replace("'", "''") & "'  "
            ' Rows that are no longer active (CREDIT_STATUS other than 'N') are left in place.
            ' Only the rows that GetCreditLimitData would show are removed.
            strSql = strSql & "  AND CU_CODE ='" & Replace(CustomerCode, "'", "''") & "' AND NVL(CREDIT_STATUS,'N')='N' and OPC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()

            strSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
            strSql += "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE  "
            strSql += ", apc_mhcode,Apc_Reason,APC_MODULEFROM ) VALUES ( 'OP' , SYSDATE ,  "
            strSql = strSql & "'" & PatientNo.Replace("'", "''") & "' ,SYSDATE, 'Patient Credit Limit' , 'Deleted' , 'D' , '' ,  "
            strSql = strSql & "'" & PatientNo.Replace("'", "''") & "' , '" & HttpContext.Current.Session("USERCODE") & "' , '" & HttpContext.Current.Session("hocode") & "','' ,'OP' )  "
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
            transaction.Commit()
            connection.Close()
            Return True
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New System.Exception("Failed to Delete", ex)
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a patient's active credit limits in the session branch, newest first. Each row carries
    ''' the patient and customer names and the editing user. Any failure is logged and the caller
    ''' gets Nothing instead of an exception.
    ''' </summary>
    Public Function GetCreditLimitData(Optional ByVal patientNo As String = Nothing) As DataTable
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim DtTemp As New DataTable
        Dim ds As New DataSet
        Dim sqlQuery As String
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            ' sqlQuery starts as Nothing. Visual Basic string concatenation treats Nothing as an
            ' empty string, so the first += simply starts the text.
            sqlQuery += "SELECT patient.pt_no, patient.ptc_ptname, "
            sqlQuery += "  Opcreditlimit.Cu_Code,Customer.Cuc_Name, "
            sqlQuery += "  To_Char(Opcreditlimit.From_Date,'dd/MM/yyyy')From_Date, To_Char(Opcreditlimit.To_Date,'dd/MM/yyyy')To_Date,   "
            ' NVL turns missing CREDIT_LIMIT and CREDIT_GIVEN values into 0, so callers always get
            ' a number in those columns.
            sqlQuery += "  nvl(opcreditlimit.CREDIT_LIMIT,0) CREDIT_LIMIT,nvl(opcreditlimit.CREDIT_GIVEN,0) CREDIT_GIVEN,Opcreditlimit.Opc_Remarks, "
            sqlQuery += "  Opcreditlimit.Us_Code,Users.Usc_Name,To_Char(Opcreditlimit.Eddate,'dd/MM/yyyy hh:mi AM') Eddate   "
            sqlQuery += "   From Opcreditlimit,  "
            sqlQuery += "   Patient,Customer,users "
            sqlQuery += "   WHERE opcreditlimit.pT_no  = '" & Replace(patientNo, "'", "''") & "' "
            sqlQuery += "   And Patient.Pt_No = Opcreditlimit.Pt_No "
            sqlQuery += "  And Customer.Cu_Code=Opcreditlimit.Cu_Code "
            ' The (+) makes Users an Oracle outer join. A limit whose US_CODE has no matching user
            ' still appears, with a null Usc_Name. Patient and Customer remain inner joins, so a
            ' row missing either of those is dropped.
            sqlQuery += "   and Users.Us_Code(+)=Opcreditlimit.Us_Code "
            sqlQuery += " AND NVL(opcreditlimit.CREDIT_STATUS,'N')='N' and OPC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
            sqlQuery += " ORDER BY Eddate DESC "

            cmd.CommandText = sqlQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ' DataTable.Load reads the whole reader into the table before the Using block
                ' closes the reader.
                DtTemp.Load(dr)
            End Using
            connection.Close()
            Return DtTemp
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Stores the refund for one collection receipt, one UPDATE per payment mode with a positive
    ''' amount, all on the row matching RCC_SLNO. It then lowers the patient's active credit limit
    ''' by the total refunded. Because the function returns String, the Boolean results arrive as
    ''' "True" or "False".
    ''' </summary>
    Public Function RefundReceiptMaster(ByVal _CollcetionDto As CollectionDTO) As String
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim transaction As OleDbTransaction
        Dim sqlQuery As String = ""
        Dim ItemxString As String = ""
        Dim strSql As String = ""
        ' The connection is opened and the transaction begun before the Try. A failure at this
        ' stage therefore reaches the caller without being logged.
        connection.ConnectionString = appSettings.GetConnectionString()
        connection.Open()
        cmd.Connection = connection
        transaction = connection.BeginTransaction()
        cmd.Transaction = transaction
        Try
            ' Cash refund: writes the amount, the receipt date with its time, the user and the
            ' remarks.
            If _CollcetionDto.Cash > 0.0 Then
                sqlQuery = "update RECPCOLLECTIONMAST set RFN_CASH='" & _CollcetionDto.Cash & "',RFD_DATE=to_date('" & _CollcetionDto.receiptDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),RFC_USER='" & Replace(_CollcetionDto.UserCode, "'", "''") & "', RCF_REMARKS='" & _CollcetionDto.RefundRemarks.ToString.Replace("'", "''") & "' where RCC_SLNO='" & Replace(_CollcetionDto.RecieptSlno, "'", "''") & "' "
                cmd.CommandText = sqlQuery
                cmd.ExecuteNonQuery()
                sqlQuery = ""
            End If
            ' Cheque refund: also records the cheque date, number, account, bank and the hospital
            ' bank code.
            If _CollcetionDto.Cheque > 0.0 Then
                sqlQuery = "update RECPCOLLECTIONMAST set RFN_CHK='" & _CollcetionDto.Cheque & "',RFD_CHQDDDATE=to_date('" & Format(_CollcetionDto.ChequeOrDdDate, "dd/MM/yyyy") & "','dd/MM/yyyy'),RFC_CHQDDNO='" & Replace(_CollcetionDto.ChequeOrDdNo, "'", "''") & "',RFC_ACCNO='" & Replace(_CollcetionDto.AccountNo, "'", "''") & "'," _
                         & " RFC_BANK='" & Replace(_CollcetionDto.Bank, "'", "''") & "',RFD_DATE=to_date('" & _CollcetionDto.receiptDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),RFC_USER='" & Replace(_CollcetionDto.UserCode, "'", "''") & "' " & _
                         ", RCF_REMARKS='" & _CollcetionDto.RefundRemarks.ToString.Replace("'", "''") & "',RFC_HOSBKCCODE = '" & Replace(_CollcetionDto.HospitalBank, "'", "''") & "' "
                sqlQuery += " where RCC_SLNO='" & Replace(_CollcetionDto.RecieptSlno, "'", "''") & "'"
                cmd.CommandText = sqlQuery
                cmd.ExecuteNonQuery()
                sqlQuery = ""
            End If
            ' Like the other modes, the draft update writes RFD_DATE.
            If _CollcetionDto.DD > 0.0 Then
                sqlQuery = "update RECPCOLLECTIONMAST set RFN_DD='" & _CollcetionDto.DD & "',RFD_CHQDDDATE=to_date('" & Format(_CollcetionDto.ChequeOrDdDate, "dd/MM/yyyy") & "','dd/MM/yyyy'),RFC_CHQDDNO='" & Replace(_CollcetionDto.ChequeOrDdNo, "'", "''") & "'," _
                         & " RCF_REMARKS='" & _CollcetionDto.RefundRemarks.ToString.Replace("'", "''") & "',RFC_HOSBKCCODE = '" & Replace(_CollcetionDto.HospitalBank, "'", "''") & "'," _
                         & " RFD_DATE=to_date('" & _CollcetionDto.receiptDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"  _
                         & "   RFC_USER='" & Replace(_CollcetionDto.UserCode, "'", "''") & "' where RCC_SLNO='" & Replace(_CollcetionDto.RecieptSlno, "'", "''") & "'"
                cmd.CommandText = sqlQuery
                cmd.ExecuteNonQuery()
                sqlQuery = ""
            End If
            ' Card refund: records the card name and bank instead of cheque details.
            If _CollcetionDto.CreditCard > 0.0 Then
                sqlQuery = "update RECPCOLLECTIONMAST set RFN_CARD='" & _CollcetionDto.CreditCard & "',RFC_CRNAME='" & Replace(_CollcetionDto.CreditCardName, "'", "''") & "',RFD_DATE=to_date('" & _CollcetionDto.receiptDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),RFC_BANK='" & Replace(_CollcetionDto.Bank, "'", "''") & "'," _
                         & " RCF_REMARKS='" & _CollcetionDto.RefundRemarks.ToString.Replace("'", "''") & "',RFC_HOSBKCCODE = '" & Replace(_CollcetionDto.HospitalBank, "'", "''") & "'," _
                         & " RFC_USER='" & Replace(_CollcetionDto.UserCode, "'", "''") & "' where RCC_SLNO='" & Replace(_CollcetionDto.RecieptSlno, "'", "''") & "' "
                cmd.CommandText = sqlQuery
                cmd.ExecuteNonQuery()
                sqlQuery = ""
            End If
            If _CollcetionDto.NEFTTransfer > 0.0 Then
                ' A positive NEFT amount ends the method here, before the credit-limit step and
                ' before the commit. The Finally block still disposes the command and connection.
                Return False
            End If
            ' Credit-limit adjustment. This runs only when the receipt carries a patient number.
            If _CollcetionDto.PatientNo.Length > 0 Then
                Dim Limit As Double = 0.0
                sqlQuery = "SELECT nvl(CREDIT_LIMIT,0)  FROM OPCREDITLIMIT WHERE PT_NO='" & Replace(_CollcetionDto.PatientNo, "'", "''") & "' AND CU_CODE ='" & Replace(_CollcetionDto.CustomerCode, "'", "''") & "' and nvl(credit_status,'N')='N' and OPC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
                cmd.CommandText = sqlQuery
                ' If no active limit row exists, ExecuteScalar returns Nothing. Visual Basic
                ' converts that to 0, so Limit starts at 0.
                Limit = cmd.ExecuteScalar()
                ' For example, with a limit of 10000, cash of 2000 and card of 1500, Limit becomes
                ' 6500. NEFTTransfer is not positive by this point, because a positive value has
                ' already returned.
                Limit -= (_CollcetionDto.Cash + _CollcetionDto.CreditCard + _CollcetionDto.DD + _CollcetionDto.Cheque + _CollcetionDto.NEFTTransfer)
                ' The new value is written only while it stays above zero. A refund total equal to
                ' or above the stored limit leaves the row unchanged.
                If Limit > 0.0 Then
                    sqlQuery = "UPDATE OPCREDITLIMIT SET CREDIT_LIMIT= " & Limit & " WHERE PT_NO='" & Replace(_CollcetionDto.PatientNo, "'", "''") & "' AND CU_CODE ='" & Replace(_CollcetionDto.CustomerCode, "'", "''") & "' and nvl(credit_status,'N')='N' and OPC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
                    cmd.CommandText = sqlQuery
                    cmd.ExecuteNonQuery()
                End If
            End If
            transaction.Commit()
            connection.Close()
            Return True
        Catch ex As Exception
            ' On error the pending updates are rolled back and the error is logged. With no Return
            ' on this path, the caller receives Nothing.
            transaction.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection from the configured connection string and disposes it in Finally. Both
    ''' paths give Nothing: the Catch path returns it directly, and the normal path ends without a
    ''' Return, so the String result defaults to Nothing.
    ''' </summary>
    Public Function CheckPolicy(ByVal _insuranceDto As InsuranceDto) As String
        Dim appSettings As New AppSettings
        Dim connection As New OleDbConnection
        Dim cmd As New OleDbCommand

        Dim sqlText As String = ""
        Try
            connection.ConnectionString = appSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection


        Catch ex As Exception
            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function


End Class
