' Writes a diet bill to the database as one OleDb transaction, on a connection this method opens
' itself. The master row is inserted first, using a bill number and serial drawn inside the same
' transaction. Each line is then inserted under that serial, and any line that came from a diet
' booking updates that booking in the same pass. One OleDbCommand serves every statement, so its
' parameters are cleared before each new one. OleDb binds ? placeholders by position, so the order
' of the AddWithValue calls must match the column order of each statement.
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class DietaryBillingDAL
    ''' <summary>
    ''' Saves a canteen/diet bill in one transaction: the CANBILLMAST row (CM_NO from GetBillno's
    ''' GEN_CANBILLNO when the DTO has none, CMC_SLNO from GEN_CAN_SLNO as DietMarkDAL draws it when
    ''' it has none, both set back on the DTO), one CANBILLDETL row per line (the rows LoadBill and
    ''' LoadBillCancel read), and the diet bookings the lines come from are marked billed
    ''' (DBC_BILLED 'Y'), as CancelBill undoes. False after rollback and logging on failure.
    ''' </summary>
    Public Function SaveDietryBill(ByVal _Dtdata As DietaryBillingDto, ByVal _BillDetailsList As List(Of DietaryBillingDetlDto)) As Boolean
        ' AppSettings supplies both the connection string and the error log used in the Catch
        ' block.
        Dim o_AppSettings As New AppSettings
        Dim o_OleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim o_OleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim o_OleDbTransaction As System.Data.OleDb.OleDbTransaction = Nothing
        Dim sSql As String = ""
        Try
            o_OleDbConnection.ConnectionString = o_AppSettings.GetConnectionString()
            o_OleDbConnection.Open()
            o_OleDbCommand.Connection = o_OleDbConnection
            ' Every statement below runs under this transaction, so the numbers drawn and the rows
            ' written are committed or rolled back together.
            o_OleDbTransaction = o_OleDbConnection.BeginTransaction
            o_OleDbCommand.Transaction = o_OleDbTransaction
            With _Dtdata
                If String.IsNullOrEmpty(.CM_NO) Then
                    o_OleDbCommand.CommandText = "select GEN_CANBILLNO(?) from dual"
                    ' The bill number is drawn for the DTO's outlet, or for the outlet code held
                    ' in the web session when the DTO has none.
                    o_OleDbCommand.Parameters.AddWithValue("?", If(.OU_CODE, If(HttpContext.Current.Session("OutletCode"), "")))
                    .CM_NO = o_OleDbCommand.ExecuteScalar() & ""
                    ' The & "" turns a null result into text, so when the number function returns
                    ' nothing the bill starts the sequence at 000001.
                    If .CM_NO = "" Then .CM_NO = "000001"
                End If
                If String.IsNullOrEmpty(.CMC_SLNO) Then
                    o_OleDbCommand.Parameters.Clear()
                    o_OleDbCommand.CommandText = "select GEN_CAN_SLNO(?, ?) from dual"
                    ' The current calendar year is passed rather than the bill date, so a bill
                    ' dated in an earlier year still draws its serial under today's year.
                    o_OleDbCommand.Parameters.AddWithValue("?", Date.Today.Year)
                    o_OleDbCommand.Parameters.AddWithValue("?", If(.CMC_MHCODE, If(HttpContext.Current.Session("HoCode"), "")))
                    .CMC_SLNO = CStr(o_OleDbCommand.ExecuteScalar())
                End If
                sSql = "INSERT INTO CANBILLMAST (CMC_SLNO, CM_NO, CMD_DATE, CMC_CACR, CMC_TYPE, CU_CODE, PT_NO, IP_NO, CMC_NAME, EM_CODE, ST_CODE, SC_CODE, "
                sSql += "CMN_GROSS, CMN_DISCOUNT, CMN_NETAMT, CMN_OUTCOLL, US_CODE, OU_CODE, CMC_MHCODE, CMC_FINYEAR) "
                ' CMN_OUTCOLL is written as a literal 0 because a new bill has nothing collected
                ' yet; SaveCrBillColl later adds each collection to it.
                sSql += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, 0, ?, ?, ?, ?)"
                o_OleDbCommand.Parameters.Clear()
                o_OleDbCommand.CommandText = sSql
                o_OleDbCommand.Parameters.AddWithValue("?", .CMC_SLNO)
                o_OleDbCommand.Parameters.AddWithValue("?", .CM_NO)
                ' An unset bill date (Date.MinValue) is stored as the current date and time.
                o_OleDbCommand.Parameters.AddWithValue("?", If(.CMD_DATE = Date.MinValue, DateTime.Now, .CMD_DATE))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.CMC_CACR, ""))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.CMC_TYPE, ""))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.CU_CODE, ""))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.PT_NO, ""))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.IP_NO, ""))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.CMC_NAME, ""))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.EM_CODE, ""))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.ST_CODE, ""))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.SC_CODE, ""))
                o_OleDbCommand.Parameters.AddWithValue("?", .CMN_GROSS)
                o_OleDbCommand.Parameters.AddWithValue("?", .CMN_DISCOUNT)
                o_OleDbCommand.Parameters.AddWithValue("?", .CMN_NETAMT)
                ' The user code prefers US_CODE, then UserCode.
                o_OleDbCommand.Parameters.AddWithValue("?", If(.US_CODE, If(.UserCode, "")))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.OU_CODE, ""))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.CMC_MHCODE, If(HttpContext.Current.Session("HoCode"), "")))
                o_OleDbCommand.Parameters.AddWithValue("?", If(.CMC_FINYEAR, ""))
                o_OleDbCommand.ExecuteNonQuery()

                ' Every line is stored under the master's CMC_SLNO. An empty list still commits a
                ' bill with no lines.
                For Each _detl As DietaryBillingDetlDto In _BillDetailsList
                    sSql = "INSERT INTO CANBILLDETL (CMC_SLNO, FI_CODE, CDN_QTY, CDN_RATE, CDN_DISPER, CDN_DISAMT, CDC_CANCEL, DB_SLNO, DBN_ORDER, OU_CODE, CDC_MHCODE) "
                    sSql += "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                    o_OleDbCommand.Parameters.Clear()
                    o_OleDbCommand.CommandText = sSql
                    o_OleDbCommand.Parameters.AddWithValue("?", .CMC_SLNO)
                    o_OleDbCommand.Parameters.AddWithValue("?", If(_detl.FI_CODE, ""))
                    ' Val reads the leading number of the text, so "2.5" gives 2.5, and blank or
                    ' non-numeric text gives 0.
                    o_OleDbCommand.Parameters.AddWithValue("?", Val(_detl.CDN_QTY))
                    o_OleDbCommand.Parameters.AddWithValue("?", Val(_detl.CDN_RATE))
                    o_OleDbCommand.Parameters.AddWithValue("?", Val(_detl.CDN_DISPER))
                    o_OleDbCommand.Parameters.AddWithValue("?", Val(_detl.CDN_DISAMT))
                    o_OleDbCommand.Parameters.AddWithValue("?", If(_detl.CDC_CANCEL, ""))
                    o_OleDbCommand.Parameters.AddWithValue("?", If(_detl.DB_SLNO, ""))
                    o_OleDbCommand.Parameters.AddWithValue("?", If(_detl.DBN_ORDER, ""))
                    ' A line without its own outlet or hospital code takes the bill's code.
                    o_OleDbCommand.Parameters.AddWithValue("?", If(_detl.OU_CODE, If(.OU_CODE, "")))
                    o_OleDbCommand.Parameters.AddWithValue("?", If(_detl.CDC_MHCODE, If(.CMC_MHCODE, "")))
                    o_OleDbCommand.ExecuteNonQuery()
                    ' The serial is written back so the caller's detail objects carry the value
                    ' they were saved under.
                    _detl.CMC_SLNO = .CMC_SLNO
                    ' Only lines that came from a diet booking touch DIETBOOKINGDETL. The booking
                    ' line is found by its serial and order number and then linked to this bill.
                    If Not String.IsNullOrEmpty(_detl.DB_SLNO) Then
                        o_OleDbCommand.Parameters.Clear()
                        o_OleDbCommand.CommandText = "update dietbookingdetl set cmc_slno = ?, dbc_billed = 'Y' where db_slno = ? and dbn_order = ?"
                        o_OleDbCommand.Parameters.AddWithValue("?", .CMC_SLNO)
                        o_OleDbCommand.Parameters.AddWithValue("?", _detl.DB_SLNO)
                        o_OleDbCommand.Parameters.AddWithValue("?", If(_detl.DBN_ORDER, ""))
                        o_OleDbCommand.ExecuteNonQuery()
                    End If
                Next
            End With
            ' True is returned only after the commit succeeds.
            o_OleDbTransaction.Commit()
            o_OleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when the failure happened while opening the connection,
            ' in which case there is nothing to roll back.
            If o_OleDbTransaction IsNot Nothing Then o_OleDbTransaction.Rollback()
            ' The log entry records the class name, the method name and the request URL, and the
            ' exception itself is passed along.
            o_AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Disposal runs on every path, including after the explicit Close on success.
            o_OleDbCommand.Dispose()
            o_OleDbConnection.Dispose()
        End Try
    End Function
End Class
