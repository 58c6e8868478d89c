' Pharmacy data-access checks and small lookups over drug requests, bills, credit collections and
' hospital settings, run through OleDb with SQL that uses Nvl, To_Date and the (+) outer-join
' marker. Each method opens its own connection from AppSettings.GetConnectionString, binds values
' to positional "?" markers, and disposes the command and connection in Finally, so the methods
' share no state and can be called in any order. On an exception each method logs through
' AppSettings.SaveTextToFile and returns a neutral value: an empty string, Nothing or False. For
' the string checks, that empty string is the same value returned when the check passes. The log
' text reads HttpContext.Current.Request, so these methods expect to run inside a web request.
' RemoveProcedure is the only writer, and it wraps its updates in one transaction.
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Configuration


Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Returns an empty string only when the request line for itCode is still active and its open
    ''' quantity equals qty; otherwise it returns a message asking the caller to refresh. The first
    ''' query counts matching lines on non-cancelled request masters. The second computes the open
    ''' quantity as Drn_Qty minus (Drn_Saleqty plus Drn_Cancelqty), with each null treated as 0.
    ''' </summary>
    Public Function CheckCancelRequest(ByVal prSlno As String, ByVal itCode As String, ByVal qty As Integer) As String
        Dim appSett As New AppSettings
        Dim _strQuery As String
        Dim _recCount As Integer
        Dim _dtReq As DataTable
        Dim _oledbConnection As OleDbConnection
        Dim _oledbCommand As OleDbCommand = New OleDbCommand()
        _oledbConnection = New OleDbConnection()
        Dim availableQty As Decimal
        Dim err As String = ""
        _dtReq = New DataTable()

        Try
            _oledbConnection.ConnectionString = appSett.GetConnectionString
            _oledbConnection.Open()
            _oledbCommand.Connection = _oledbConnection
            'Check Already Cancel Request

            _strQuery = "Select Nvl(Count(Patdrgreqmst.Dr_Slno),0) From Patdrgreqdet,Patdrgreqmst Where Patdrgreqmst.Dr_Slno = Patdrgreqdet.Dr_Slno " _
                       + " And Patdrgreqdet.Dr_Slno = ? And It_Code=? And Nvl(Patdrgreqmst.Drc_Cancel,'N') = 'N' "

            _oledbCommand.CommandText = _strQuery
            _oledbCommand.Parameters.Clear()
            ' OleDb binds parameters by position, not by name, so the AddWithValue order must
            ' follow the "?" order in the SQL. Appending "" turns a Nothing argument into an empty
            ' string.
            _oledbCommand.Parameters.AddWithValue("@prSlno", prSlno & "")
            _oledbCommand.Parameters.AddWithValue("@itCode", itCode & "")

            ' The count is wrapped in Nvl and concatenated with "", so CInt always receives a
            ' number in text form.
            _recCount = CInt(_oledbCommand.ExecuteScalar() & "")

            If _recCount = 0 Then
                err = "Some medicines are cancelled,Refreshing needed."
            Else
                ' The same command is reused, so the old parameters are cleared and the two values
                ' added again in the same order. Example: Drn_Qty 10, Saleqty 3, Cancelqty 2 gives
                ' an open quantity of 5.
                _strQuery = "Select Nvl(Drn_Qty,0) -(Nvl(Drn_Saleqty,0) + Nvl(Drn_Cancelqty,0)) Drn_Qty From Patdrgreqdet,Patdrgreqmst Where Patdrgreqmst.Dr_Slno = Patdrgreqdet.Dr_Slno " _
                           + " And Patdrgreqdet.Dr_Slno = ? And It_Code=? And Nvl(Patdrgreqmst.Drc_Cancel,'N') = 'N' "
                _oledbCommand.CommandText = _strQuery
                _oledbCommand.Parameters.Clear()
                _oledbCommand.Parameters.AddWithValue("@prSlno", prSlno & "")
                _oledbCommand.Parameters.AddWithValue("@itCode", itCode & "")
                Using _oledbDataReader As OleDbDataReader = _oledbCommand.ExecuteReader()
                    _dtReq.Load(_oledbDataReader)
                End Using
                ' With no rows, availableQty keeps its default of 0, so a qty of 0 would pass the
                ' check. When Drn_Qty is DBNull, it is also read as 0.
                If _dtReq.Rows.Count > 0 Then
                    availableQty = CDec(If(IsDBNull(_dtReq.Rows(0)("Drn_Qty")), 0, _dtReq.Rows(0)("Drn_Qty")))
                End If
                ' With an open quantity of 5, a qty of 5 leaves err empty and a qty of 6 returns
                ' the quantity-change message.
                If availableQty <> CDec(qty) Then
                    err = "Some medicines request quantity change found,Refreshing needed."
                End If
            End If
            Return err
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & _
              System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name() & " : " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
              HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failed check returns "", which callers cannot tell apart from a passing check.
            Return ""
        Finally
            _oledbCommand.Dispose()
            _oledbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a message when any money has been collected against the bill, and "" otherwise. The
    ''' amount is the sum of amount, disputed, discount and TDS over collection details that are not
    ''' cancelled and not partial-pay, for module 'PBP' with Moduleslno matching bmcSlno.
    ''' </summary>
    Public Function CreditCollectionChecking(ByVal bmcSlno As String) As String
        Dim appSett As New AppSettings
        Dim _strQuery As String = ""
        Dim obj As String
        Dim _dt As DataTable = New DataTable()
        Dim _oledbConnection As OleDbConnection
        Dim _oledbCommand As OleDbCommand = New OleDbCommand()
        _oledbConnection = New OleDbConnection()
        Dim err As String = ""

        Try
            'Rcn_Amount,Rcn_Disput,Rdn_Discount,Rsn_Tds
            _oledbConnection.ConnectionString = appSett.GetConnectionString
            _oledbConnection.Open()
            _oledbCommand.Connection = _oledbConnection


            _strQuery = "Select Nvl(Sum(Nvl(Recpcollectiondetl.Rcn_Amount,0) + Nvl(Recpcollectiondetl.Rcn_Disput,0) + Nvl(Recpcollectiondetl.Rdn_Discount,0)+ Nvl(Recpcollectiondetl.Rsn_Tds,0)),0) Amount "
            _strQuery += "From Recpcollectionmast,Recpcollectiondetl "
            _strQuery += "Where Recpcollectionmast.Rcc_Slno = Recpcollectiondetl.Rcc_Slno "
            _strQuery += "And Modules = 'PBP' "
            ' Only one parameter is bound, so the whole bmcSlno string is compared as a single
            ' value inside In; a comma list is not split here.
            _strQuery += "And Moduleslno In (?) "
            _strQuery += "And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N' "
            _strQuery += "And Nvl(Rcc_Partialpay,'N') = 'N'"

            _oledbCommand.CommandText = _strQuery
            _oledbCommand.Parameters.Clear()
            _oledbCommand.Parameters.AddWithValue("@bmcSlno", bmcSlno & "")

            ' The outer Nvl makes the sum 0 when no rows match, so CDbl gets a number. Example: an
            ' amount of 500 and a discount of 20 give 520, which is above 0, so the method returns
            ' the message.
            obj = _oledbCommand.ExecuteScalar()
            If CDbl(obj) > 0 Then
                err = "Cannot edit this bill. Credit bill collection had done"
                Return err
            Else
                Return err
            End If

        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & _
              System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name() & " : " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
              HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the method returns "", the same value that means no collection was found.
            Return ""
        Finally
            _oledbCommand.Dispose()
            _oledbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per It_Code holding the number of distinct Do_Code values across the given
    ''' requests. drSlno is a comma-separated list; each piece gets its own "?" and parameter.
    ''' </summary>
    Public Function RequestSelectionChecking(ByVal drSlno As String) As DataTable
        Dim appSett As New AppSettings
        Dim _strQuery As String = ""
        Dim _dt As DataTable = New DataTable()
        Dim _oledbConnection As OleDbConnection
        Dim _oledbCommand As OleDbCommand = New OleDbCommand()
        _oledbConnection = New OleDbConnection()

        Try
            _oledbConnection.ConnectionString = appSett.GetConnectionString
            _oledbConnection.Open()
            _oledbCommand.Connection = _oledbConnection
            ' Example: "'R1', 'R2'" splits into two pieces, trimmed to R1 and R2, and builds In
            ' (?,?). An empty drSlno still yields one empty piece, so the query runs as In (?)
            ' bound to "".
            Dim _slnos As String() = drSlno.Split(","c)
            Dim _marks As New List(Of String)
            _oledbCommand.Parameters.Clear()
            For _i As Integer = 0 To _slnos.Length - 1
                _marks.Add("?")
                ' Spaces are trimmed first, then single quotes, so quoted lists from callers bind
                ' as plain values.
                _oledbCommand.Parameters.AddWithValue("@drSlno" & _i, _slnos(_i).Trim().Trim("'"c))
            Next
            _strQuery = "Select Count(Distinct Do_Code) Count,It_Code From Patdrgreqdet,Patdrgreqmst Where Patdrgreqmst.Dr_Slno = Patdrgreqdet.Dr_Slno " _
                        & "And Patdrgreqmst.Dr_Slno In (" & String.Join(",", _marks) & ") Group By It_Code"
            _oledbCommand.CommandText = _strQuery
            Using _dr As OleDbDataReader = _oledbCommand.ExecuteReader()
                _dt.Load(_dr)
            End Using
            ' The connection is closed here, and Finally disposes it as well.
            _oledbConnection.Close()
            Return _dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & _
              System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name() & " : " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
              HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oledbCommand.Dispose()
            _oledbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-column table named Taxreq. A non-empty ipno reads the admission's Ipc_Taxreq,
    ''' and only then is vscSlno ignored; otherwise the visit's Vsc_Taxreq is read. A null flag
    ''' becomes 'Y', but a missing row gives an empty table rather than 'Y'.
    ''' </summary>
    Public Function GetTaxRequiredParameter(ByVal ipno As String, Optional ByVal vscSlno As String = "") As DataTable
        Dim appSett As New AppSettings
        Dim _strQuery As String = ""
        Dim _dt As DataTable = New DataTable()
        Dim _oledbConnection As OleDbConnection = New OleDbConnection()
        Dim _oledbCommand As OleDbCommand = New OleDbCommand()

        Try
            _oledbConnection.ConnectionString = appSett.GetConnectionString
            _oledbConnection.Open()
            _oledbCommand.Connection = _oledbConnection

            If ipno <> "" Then
                _strQuery = "Select Nvl(Ipc_Taxreq,'Y') Taxreq From Ipadmiss Where Ip_No = ? "
                _oledbCommand.Parameters.AddWithValue("@ipno", ipno & "")
            Else
                _strQuery = "Select Nvl(Vsc_Taxreq,'Y') Taxreq From Visitkey Where Vsc_Slno = ?"
                _oledbCommand.Parameters.AddWithValue("@vscSlno", vscSlno & "")
            End If

            _oledbCommand.CommandText = _strQuery
            Using _dr As OleDbDataReader = _oledbCommand.ExecuteReader()
                _dt.Load(_dr)
            End Using
            _oledbConnection.Close()
            Return _dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & _
              System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name() & " : " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
              HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oledbCommand.Dispose()
            _oledbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the ou_code of the pharmacy that nurseparam links to the unit oucode through
    ''' ou_phcode, limited to pharmacies whose Prc_Mhcode equals mhcode.
    ''' </summary>
    Public Function GetouCode(ByVal mhcode As String, ByVal oucode As String) As String
        Dim appSett As New AppSettings
        Dim _strQuery As String = ""
        Dim _dt As DataTable = New DataTable()
        Dim _oledbConnection As OleDbConnection = New OleDbConnection()
        Dim _oledbCommand As OleDbCommand = New OleDbCommand()
        Dim ouc As String

        ouc = ""

        Try
            _oledbConnection.ConnectionString = appSett.GetConnectionString
            _oledbConnection.Open()
            _oledbCommand.Connection = _oledbConnection
            _strQuery = "SELECT pharmacy.ou_code "
            _strQuery += "FROM pharmacy, "
            _strQuery += "  nurseparam "
            _strQuery += "WHERE pharmacy.ou_code  =nurseparam.ou_phcode "
            _strQuery += "AND nurseparam.Ou_Code  =? "
            _strQuery += "AND pharmacy.Prc_Mhcode = ? "
            _oledbCommand.CommandText = _strQuery
            ' oucode is added before mhcode, which is the reverse of the argument order, because
            ' the "?" for nurseparam.Ou_Code comes first in the SQL.
            _oledbCommand.Parameters.AddWithValue("@oucode", oucode & "")
            _oledbCommand.Parameters.AddWithValue("@mhcode", mhcode & "")
            ' The scalar query runs twice: once for the DBNull test and once to read the value. A
            ' DBNull result leaves ouc as "".
            If Not IsDBNull(_oledbCommand.ExecuteScalar()) Then
                ouc = CStr(_oledbCommand.ExecuteScalar())
            End If
            Return ouc
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & _
              System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name() & " : " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
              HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the "" default, a failure here returns Nothing.
            Return Nothing
        Finally
            _oledbCommand.Dispose()
            _oledbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Marks request lines as cancelled. For each item it sets DRN_CANCELQTY to drnQty and stores
    ''' the session user code, keyed by DR_SLNO and IT_CODE. The value overwrites the stored cancel
    ''' quantity rather than adding to it. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function RemoveProcedure(ByVal _ListremovePro As List(Of ERXDTO)) As Boolean
        Dim _result As Boolean
        Dim appSett As New AppSettings
        Dim _strQuery As String = ""
        Dim _oledbConnection As OleDbConnection = New OleDbConnection()
        Dim _oledbCommand As OleDbCommand = New OleDbCommand()
        Dim _cusDataTable As DataTable = New DataTable()
        Dim _tmpNo As Integer = 0
        Dim ipNo As String = ""
        Dim oledbTransaction As OleDbTransaction = Nothing
        Try
            _oledbConnection.ConnectionString = appSett.GetConnectionString
            _oledbConnection.Open()
            _oledbCommand.Connection = _oledbConnection
            ipNo = ""
            _tmpNo = 0
            ' The command must carry the transaction, because OleDb rejects commands on a
            ' connection with a pending local transaction when Transaction is not set. One failed
            ' update rolls back every earlier update in the list.
            oledbTransaction = _oledbConnection.BeginTransaction()
            _oledbCommand.Transaction = oledbTransaction

            For Each item As ERXDTO In _ListremovePro
                With item
                    _strQuery = " UPDATE PATDRGREQDET SET  "
                    _strQuery += "   DRN_CANCELQTY = ?, "
                    _strQuery += "  DRC_CANCELUSCODE = ? "
                    _strQuery += " WHERE DR_SLNO       = ? "
                    _strQuery += " AND  IT_CODE = ? "
                    _oledbCommand.CommandText = _strQuery
                    _oledbCommand.Parameters.Clear()
                    _oledbCommand.Parameters.AddWithValue("@drnQty", .drnQty & "")
                    ' The user code comes from the web session, so this needs a session-enabled
                    ' request.
                    _oledbCommand.Parameters.AddWithValue("@usCode", HttpContext.Current.Session("UserCode") & "")
                    _oledbCommand.Parameters.AddWithValue("@drSlno", .DR_SLNO & "")
                    _oledbCommand.Parameters.AddWithValue("@itCode", .itCode & "")
                    _oledbCommand.ExecuteNonQuery()
                End With
            Next

            oledbTransaction.Commit()
            _oledbConnection.Close()
            _result = True
            Return _result
        Catch ex As Exception
            ' The transaction is Nothing when opening the connection failed, so there is nothing
            ' to roll back in that case.
            If oledbTransaction IsNot Nothing Then
                If oledbTransaction IsNot Nothing Then oledbTransaction.Rollback()
            End If
            appSett.SaveTextToFile("Method : " & _
              System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name() & " : " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
              HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _result = False
            Return _result
        Finally
            _oledbCommand.Dispose()
            _oledbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the customer name and GSTIN for the bill bmcSlno. The (+) outer join keeps the bill
    ''' row even when no customer matches, leaving both columns null.
    ''' </summary>
    Public Function GetTopupDetailPrint(ByVal bmcSlno As String, Optional ByVal flag As String = "") As DataTable
        Dim appSett As New AppSettings
        Dim _strQuery As String = ""
        Dim _dt As DataTable = New DataTable()
        Dim _oledbConnection As OleDbConnection = New OleDbConnection()
        Dim _oledbCommand As OleDbCommand = New OleDbCommand()

        Try
            _oledbConnection.ConnectionString = appSett.GetConnectionString
            _oledbConnection.Open()
            _oledbCommand.Connection = _oledbConnection
            Dim multi As String = ConfigurationManager.AppSettings("Multi")
            Dim _oResult As Object
            If IsNothing(multi) Then
                multi = "N"
            End If
            _strQuery = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            _oledbCommand.CommandText = _strQuery
            ' This scalar runs before any parameter is added, and the command's parameter
            ' collection is still empty at this point.
            _oResult = _oledbCommand.ExecuteScalar
            _strQuery = "SELECT CUSTOMER.CUC_NAME,CUC_GSTIN "
            _strQuery += "  FROM PBILLMAST, "
            _strQuery += "       CUSTOMER "
            _strQuery += " WHERE PBILLMAST.BMC_SLNO= ? "
            ' With flag "TC" the customer is the bill's copay-deducted customer; any other flag,
            ' including the default "", uses the bill's own cu_code.
            If flag = "TC" Then
                _strQuery += "            and CUSTOMER.CU_CODE (+)= PBILLMAST.BMC_COPAYDED_CUCODE"
            Else
                _strQuery += "            and CUSTOMER.CU_CODE (+)= PBILLMAST.cu_code"
            End If

            _oledbCommand.CommandText = _strQuery
            _oledbCommand.Parameters.AddWithValue("@bmcSlno", bmcSlno & "")
            Using _Dr As OleDbDataReader = _oledbCommand.ExecuteReader()
                _dt.Load(_Dr)
            End Using
            Return _dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & _
              System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name() & " : " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
              HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oledbCommand.Dispose()
            _oledbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns HOC_LISTALLPHLABBILLS defaulted to 'N' when null. Callers get one row per HOSPITAL
    ''' row, and an empty table when there is none.
    ''' </summary>
    Public Function GetHospitalParamSettingsPh() As DataTable
        Dim appSett As New AppSettings
        Dim _strQuery As String = ""
        Dim _dt As DataTable = New DataTable()
        Dim _oledbConnection As OleDbConnection = New OleDbConnection()
        Dim _oledbCommand As OleDbCommand = New OleDbCommand()

        Try
            _oledbConnection.ConnectionString = appSett.GetConnectionString
            _oledbConnection.Open()
            _oledbCommand.Connection = _oledbConnection
            _strQuery = " SELECT NVL(HOC_LISTALLPHLABBILLS,'N')HOC_LISTALLPHLABBILLS FROM HOSPITAL "

            _oledbCommand.CommandText = _strQuery
            Using _dr As OleDbDataReader = _oledbCommand.ExecuteReader()
                _dt.Load(_dr)
            End Using
            Return _dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & _
              System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name() & " : " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
              HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oledbCommand.Dispose()
            _oledbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the patient's non-cancelled bills on the calendar day of bmdDate that contain any item
    ''' sharing a Cm_Code with itCode, the item itself included. Each row carries the doctor, item,
    ''' bill, counter and user details.
    ''' </summary>
    Public Function GetGenericWiseDuplicateItem(ByVal ptNo As String, ByVal bmdDate As Date, ByVal itCode As String) As DataTable
        Dim appSett As New AppSettings
        Dim _strQuery As String = ""
        Dim _dt As DataTable = New DataTable()
        Dim _oledbConnection As OleDbConnection = New OleDbConnection()
        Dim _oledbCommand As OleDbCommand = New OleDbCommand()

        Try
            _oledbConnection.ConnectionString = appSett.GetConnectionString
            _oledbConnection.Open()
            _oledbCommand.Connection = _oledbConnection
            ' All joins are inner joins, so a bill whose doctor, counter, pharmacy or user row is
            ' missing drops out. The day window is written as text in dd/MM/yyyy form with the
            ' invariant culture, from 00:00:00 to 23:59:59 of that day, so the server's culture
            ' does not change the date format.
            _strQuery = "Select Doctor.Doc_Name,Itc_Desc,Cmc_Desc,Pbillmast.Bm_No,Pbillmast.Bmd_Date,Phc_Name,Pcc_Desc,Usc_Name,Meddesc.Cm_Code " _
                         & "From Pbilldetl,Pbillmast,Meddesc,Doctor,Pharmacy,Phcounter,Medgencomb,Users " _
                         & "Where Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno " _
                         & "And Pbilldetl.It_Code = Meddesc.It_Code " _
                         & "And Meddesc.Cm_Code = Medgencomb.Cm_Code " _
                         & "And Pbillmast.Pc_Cntrcode = Phcounter.Pc_Cntrcode " _
                         & "And Pharmacy.Ou_Code = Pbillmast.Ou_Code " _
                         & "And Pbillmast.Us_Code = Users.Us_Code " _
                         & "And Pbillmast.Do_Code = Doctor.Do_Code " _
                         & "And Pbillmast.Pt_No = ? " _
                         & "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' " _
                         & "And Pbillmast.Bmd_Date Between To_Date ('" & bmdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') " _
                         & "And To_Date ('" & bmdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') " _
                         & "And Meddesc.Cm_Code In (Select Meddesc.Cm_Code From Meddesc Where It_Code = ?)"
            _oledbCommand.CommandText = _strQuery
            ' ptNo is bound before itCode, matching the Pt_No "?" and then the sub-query's "?".
            _oledbCommand.Parameters.AddWithValue("@ptNo", ptNo & "")
            _oledbCommand.Parameters.AddWithValue("@itCode", itCode & "")
            Using _Dr As OleDbDataReader = _oledbCommand.ExecuteReader()
                _dt.Load(_Dr)
            End Using
            Return _dt
        Catch ex As Exception
            appSett.SaveTextToFile("Method : " & _
              System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name() & " : " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & _
              HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A failure returns Nothing rather than an empty table, so callers must check for
            ' Nothing.
            Return Nothing
        Finally
            _oledbCommand.Dispose()
            _oledbConnection.Dispose()
        End Try
    End Function


End Class
