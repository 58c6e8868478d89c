' Reads and records discharge-bill data: whether a bill is too old to edit, lab refund totals,
' bills open for a relieve request, the customer a bill is charged to, and discount category
' details. Each method opens its own OleDb connection from the AppSettings connection string. It
' runs positional "?" queries and returns a DataTable, a string or a flag, and it disposes the
' command and connection in Finally. On an exception the method logs through SaveTextToFile with
' the request URL and returns Nothing, or False from SendRelieveRequest. SendRelieveRequest is the
' only writer, and it sets the Ipc_Slno that RelieveRequestList filters on.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IpDischargeBillDAL

    ''' <summary>
    ''' Returns an empty string when the bill may still be edited, or a message when its date falls
    ''' on or before today minus the hospital's back-days limit. Both checks use
    ''' HttpContext.Current: the session "HoCode" in the query and the request URL in the log.
    ''' </summary>
    Public Function CheckBackdaysEditing(ByVal dmcSlno As String) As String

        Dim objData As New AppSettings
        Dim dtDetails As DataTable
        Dim dbCono As OleDbConnection
        Dim dbCommand As New OleDbCommand()
        Dim sSql As String
        dbCono = New OleDbConnection
        Dim sMessage As String
        Dim nHcount As Integer
        sSql = ""
        sMessage = ""
        nHcount = 0

        Try

            dbCono.ConnectionString = objData.GetConnectionString
            dbCono.Open()
            dbCommand.Connection = dbCono
            dtDetails = New DataTable

            ' Reads the bill date of the discharge bill. If no bill matches, Rows(0) further down
            ' throws, and the caller gets Nothing from the Catch.
            sSql = "Select Dmd_Date Billdate From Disbillmast Where Dmc_Slno = ?"
            dbCommand.CommandText = sSql
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("?", If(dmcSlno, ""))
            Using dbr As OleDbDataReader = dbCommand.ExecuteReader
                dtDetails.Load(dbr)
            End Using

            ' Nvl supplies 365 only when the Ipparam row exists but its column is null. With no
            ' row, ExecuteScalar returns Nothing, which converts to 0, so the cutoff becomes the
            ' current moment.
            sSql = "Select Nvl(Ipn_Backdays,365) Ipn_Backdays From Ipparam Where Mh_Code = ?"
            dbCommand.CommandText = sSql
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            nHcount = dbCommand.ExecuteScalar

            ' The cutoff keeps the time of day from Date.Now. Example with nHcount = 30: a bill
            ' dated 40 days ago is on or before the cutoff and gets the message, while a bill
            ' dated 10 days ago returns an empty string.
            If Date.Now.AddDays(-nHcount) >= dtDetails.Rows(0).Item("Billdate") Then
                ' Uses the singular "day" only when the limit is exactly 1.
                If nHcount = 1 Then
                    sMessage = "Cannot edit bills saved before " & nHcount & " day"
                Else
                    sMessage = "Cannot edit bills saved before " & nHcount & " days"
                End If

            End If
            Return sMessage
        Catch ex As Exception
            ' Nothing differs from the empty string the method returns for an editable bill, so
            ' callers can tell a failure from a pass.
            objData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbCono.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row with Amount (the sum of quantity times rate), Discount and Netamt (Amount
    ''' minus Discount). The sums cover the non-cancelled refund lines of non-cancelled bills for
    ''' the given IP number and discharge bill. The outer Nvl turns an empty sum into 0, so a row
    ''' still comes back with zeros when nothing matches.
    ''' </summary>
    Public Function LabGrossRefundForDetailPrint(ByVal dmcSlno As String, ByVal ipNo As String) As DataTable
        Dim objData As New AppSettings()
        Dim dtDetails As DataTable
        Dim dbCommand As OleDbCommand
        Dim dbconnection As New OleDbConnection()
        dbCommand = New OleDbCommand()
        dtDetails = New DataTable()
        Dim sSql As String = ""
        Try
            dbconnection.ConnectionString = objData.GetConnectionString
            dbconnection.Open()
            dbCommand.Connection = dbconnection
            sSql += "SELECT Nvl(SUM(Nvl(Refundbilldetl.Rfn_Qty,0) * Nvl(Refundbilldetl.Pdn_Rate,0)),0) Amount,"
            sSql += "Nvl(SUM(Nvl(Refundbilldetl.Rfn_Disamt,0)),0) Discount,Nvl(SUM((Nvl(Refundbilldetl.Rfn_Qty,0) * Nvl(Refundbilldetl.Pdn_Rate,0)) - Nvl(Refundbilldetl.Rfn_Disamt,0)),0) Netamt "
            sSql += "FROM Billmast,Billdetl,Refundbilldetl "
            sSql += "WHERE  Billmast.Bmc_Slno = Billdetl.Bmc_Slno "
            ' A refund line is matched to its bill line on bill serial, product code and Bmc_Cnt,
            ' so each refund pairs with exactly that billed item.
            sSql += "And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno "
            sSql += "And Billdetl.Pd_Code = Refundbilldetl.Pd_Code "
            sSql += "And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt "
            sSql += "AND Billmast.Ip_No                     = ? "
            sSql += "AND Billmast.Dmc_Slno                  = ? "
            sSql += "AND NVL(Billmast.Bmc_Cancel,'N')       = 'N' "
            sSql += "AND NVL(Refundbilldetl.Rfc_Cancel,'N') = 'N' "
            ' Keeps lines whose package code is null or 'N', and keeps other package lines only
            ' when the bill master also carries a package code.
            sSql += "And (Nvl(Billdetl.Pk_Code,'N') = 'N' Or (Billdetl.Pk_Code Is Not Null And Billmast.Pk_Code Is Not Null)) "

            dbCommand.CommandText = sSql
            dbCommand.Parameters.Clear()
            ' OleDb binds by position, so ipNo must be added before dmcSlno to match the order of
            ' the placeholders.
            dbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            dbCommand.Parameters.AddWithValue("?", If(dmcSlno, ""))
            Using dbr As OleDbDataReader = dbCommand.ExecuteReader()
                dtDetails.Load(dbr)
            End Using
            Return dtDetails
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            dbCommand.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists non-cancelled discharge bills with no relieve request yet (Ipc_Slno is null), joined
    ''' to the admission on IP number and hospital code. Crrecvd and Chrecvd each add the received
    ''' amount, sales tax and cess. A Dmc_Cacr code outside C, R, M and U decodes to null.
    ''' Pass_Issue is always 'N'.
    ''' </summary>
    Public Function RelieveRequestList(ByVal sFilter As String) As DataTable
        Dim objData As New AppSettings()
        Dim dtDetails As DataTable
        Dim dbCommand As OleDbCommand
        Dim dbconnection As New OleDbConnection()
        dbCommand = New OleDbCommand()
        dtDetails = New DataTable()
        Dim sSql As String = ""
        Try
            dbconnection.ConnectionString = objData.GetConnectionString
            dbconnection.Open()
            dbCommand.Connection = dbconnection
            ' sFilter is appended as raw SQL after the last condition, so it must begin with a
            ' keyword such as "And" or "Order By". An empty filter leaves only the base
            ' conditions.
            sSql = "Select Disbillmast.Dm_No,Disbillmast.Dmc_Slno,Disbillmast.Dmd_Date, Disbillmast.Ip_No,Ipadmiss.Ptc_Ptname,Disbillmast.Pt_No, Nvl(Disbillmast.Dmn_Finalptpayable,0) Dmn_Finalptpayable, Nvl(Disbillmast.Dmn_Finalcredit,0) Dmn_Finalcredit, Decode(Disbillmast.Dmc_Cacr,'C','Cash','R','Credit','M','Complimentary','U','Unsettled') Dmc_Cacr,'N' Pass_Issue,''Remarks, Nvl(Disbillmast.Dmn_Crrecvd,0)+Nvl(Disbillmast.Dmn_Salestaxcrcoll,0)+Nvl(Disbillmast.Dmn_Cesscrcoll,0) Crrecvd , Nvl(Disbillmast.Dmn_Chrecvd,0)+ Nvl(Disbillmast.Dmn_Salestaxchcoll,0)+Nvl(Disbillmast.Dmn_Cesschcoll,0) Chrecvd, To_Char(Disbillmast.Dmd_Date,'dd/MM/yyyy') Discharge_Date From Disbillmast,Ipadmiss Where Disbillmast.Ip_No = Ipadmiss.Ip_No And Disbillmast.Mh_Code = Ipadmiss.Ipc_Mhcode And Nvl(Dmc_Cancel,'N') = 'N' And Disbillmast.Ipc_Slno Is Null " & sFilter
            dbCommand.CommandText = sSql
            Using dbr As OleDbDataReader = dbCommand.ExecuteReader()
                dtDetails.Load(dbr)
            End Using
            Return dtDetails
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            dbCommand.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For each DTO, takes a new request id from f_ippatientreleasereq, inserts a marked,
    ''' non-cancelled request row, and stamps that id on the matching discharge bill. Everything
    ''' runs in one transaction that is committed after the loop. The method returns True when every
    ''' item succeeds, and an empty list commits nothing and returns True. On an exception the
    ''' commit never runs and the Boolean default False is returned.
    ''' </summary>
    Public Function SendRelieveRequest(ByVal _RelreqList As List(Of Core.RelieveRequestDto)) As Boolean
        Dim objData As New AppSettings()
        Dim dtDetails As DataTable
        Dim dbCommand As OleDbCommand
        Dim dbconnection As New OleDbConnection()
        dbCommand = New OleDbCommand()
        dtDetails = New DataTable()
        Dim dbTran As OleDbTransaction
        Dim sSql As String = ""
        Try
            dbconnection.ConnectionString = objData.GetConnectionString
            dbconnection.Open()
            dbCommand.Connection = dbconnection
            dbTran = dbconnection.BeginTransaction()
            ' A command on a connection with an open transaction must be given that transaction,
            ' or OleDb refuses to execute it.
            dbCommand.Transaction = dbTran
            Dim relreqDto As RelieveRequestDto
            Dim reqid As String
            ' The year is read once before the loop and written into the function call as a
            ' literal. Every request in one batch therefore uses the same year, even across
            ' midnight on New Year's Eve.
            Dim year As Integer = Date.Now.Year

            For Each relreqDto In _RelreqList
                With relreqDto
                    sSql = "SELECT f_ippatientreleasereq(" & year & ",?) FROM DUAL"
                    dbCommand.CommandText = sSql
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("?", If(.MultiHospitalCode, ""))
                    ' The id comes back as an object and is converted to a String, which is then
                    ' used both as the new row's key and as the value written to the bill.
                    reqid = dbCommand.ExecuteScalar()
                    sSql = " insert into IPPATIENTRELEASEREQ (IPC_SLNO,PT_NO,IP_NO ,PTC_NAME,IRD_DATE,IRC_USCODE,DMC_SLNO,"
                    sSql += "IRC_MARK,IRC_MARKUSCODE,IRC_MARKDATE,MH_CODE,IRC_CANCEL,IRC_MARKEDREM) values "
                    sSql += "( ? , ? , ? , ? , sysdate, "
                    sSql += "?, ? ,'Y',"
                    sSql += "?,sysdate,?,'N',?) "

                    dbCommand.CommandText = sSql
                    dbCommand.Parameters.Clear()
                    ' The nine values follow the placeholder order: id, patient, IP number, name,
                    ' requesting user, bill, marking user, hospital, remarks. UserCode fills both
                    ' user columns.
                    dbCommand.Parameters.AddWithValue("?", If(reqid, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Pt_No, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Ip_No, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Pt_Name, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.UserCode, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Dmc_Slno, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.UserCode, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.MultiHospitalCode, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Remarks, ""))
                    dbCommand.ExecuteNonQuery()

                    ' After this update the bill has a non-null Ipc_Slno, so RelieveRequestList no
                    ' longer returns it.
                    sSql = "UPDATE DISBILLMAST SET IPC_SLNO=?"
                    sSql += "  where IP_NO=? AND PT_NO=? AND DMC_SLNO=?"

                    dbCommand.CommandText = sSql
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("?", If(reqid, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Ip_No, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Pt_No, ""))
                    dbCommand.Parameters.AddWithValue("?", If(.Dmc_Slno, ""))
                    dbCommand.ExecuteNonQuery()
                End With
            Next
            ' Commit runs only after every item has been inserted and updated, so a failure on any
            ' item leaves the whole batch uncommitted.
            dbTran.Commit()
            dbconnection.Close()
            Return True
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            dbCommand.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the name, both address lines and GSTIN of the customer a discharge bill is charged
    ''' to. The table is empty, with no columns, when no case applies.
    ''' </summary>
    Public Function AllocationCustomer(ByVal dmcSlno As String, ByVal ipNo As String) As DataTable
        Dim objData As New AppSettings
        Dim dtDetails As DataTable
        Dim dbCommand As OleDbCommand
        Dim dbconnection As New OleDbConnection()
        dbCommand = New OleDbCommand
        dtDetails = New DataTable
        Dim sSql As String = ""
        Dim pl_Customer As String = ""
        Dim nOutData As Integer = 0
        Dim nData As Integer = 0
        Try
            dbconnection.ConnectionString = objData.GetConnectionString
            dbconnection.Open()
            dbCommand.Connection = dbconnection
            sSql = " SELECT COUNT(DMC_SLNO) FROM DISBILLMAST WHERE DMC_SLNO  = ? "
            sSql += " AND IP_NO = ?  AND NVL(DMC_CANCEL,'N') ='N' AND DMC_CACR ='U'"
            dbCommand.CommandText = sSql
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("?", If(dmcSlno, ""))
            dbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
            nData = dbCommand.ExecuteScalar()
            ' A count above zero means the bill is non-cancelled and unsettled ('U'), so the
            ' customer is taken from the admission record.
            If nData > 0 Then
                sSql = " SELECT CUC_NAME,CUC_ADD1,CUC_ADD2,Cuc_Gstin FROM IPADMISS,CUSTOMER WHERE IPADMISS.CU_CODE = CUSTOMER.CU_CODE AND DMC_SLNO  = ? "
                sSql += " AND IP_NO = ?   "
                dbCommand.CommandText = sSql
                dbCommand.Parameters.Clear()
                dbCommand.Parameters.AddWithValue("?", If(dmcSlno, ""))
                dbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
                Using dbr As OleDbDataReader = dbCommand.ExecuteReader()
                    dtDetails.Load(dbr)
                End Using
            Else
                ' Otherwise the method looks for non-cancelled credit ('R') payee allocations of
                ' the bill.
                sSql = " SELECT COUNT(DMC_SLNO) FROM DISBILLPAYEEALLOC WHERE DMC_SLNO  = ? "
                sSql += "and DMC_CACR='R'AND IP_NO = ?  AND NVL(DPC_CANCEL,'N') ='N' "
                dbCommand.CommandText = sSql
                dbCommand.Parameters.Clear()
                dbCommand.Parameters.AddWithValue("?", If(dmcSlno, ""))
                dbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
                nOutData = dbCommand.ExecuteScalar()
                ' A customer is returned only when there is exactly one allocation. For example,
                ' two allocations give nOutData = 2, and the empty table is returned because no
                ' single payee can be chosen.
                If nOutData = 1 Then
                    sSql = " SELECT CUC_NAME,CUC_ADD1,CUC_ADD2,Cuc_Gstin FROM DISBILLPAYEEALLOC,CUSTOMER WHERE DISBILLPAYEEALLOC.CU_CODE = CUSTOMER.CU_CODE AND DMC_SLNO  = ? "
                    sSql += "and DMC_CACR='R' AND IP_NO = ?  AND NVL(DPC_CANCEL,'N') ='N' "
                    dbCommand.CommandText = sSql
                    dbCommand.Parameters.Clear()
                    dbCommand.Parameters.AddWithValue("?", If(dmcSlno, ""))
                    dbCommand.Parameters.AddWithValue("?", If(ipNo, ""))
                    Using dbr As OleDbDataReader = dbCommand.ExecuteReader()
                        dtDetails.Load(dbr)
                    End Using
                End If
            End If
            Return dtDetails
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            dbCommand.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the discount authority and discount category descriptions of a scheme. The (+) outer
    ''' joins keep the scheme even when either code has no match. MIN collapses the result to one
    ''' row, which has null values when no scheme matches.
    ''' </summary>
    Public Function GetDiscountCategory(ScCode As String) As DataTable
        Dim objData As New AppSettings()
        Dim dtDetails As DataTable
        Dim dbCommand As OleDbCommand
        Dim dbconnection As New OleDbConnection()
        dbCommand = New OleDbCommand()
        dtDetails = New DataTable()
        Dim sSql As String = ""
        Try
            dbconnection.ConnectionString = objData.GetConnectionString
            dbconnection.Open()
            dbCommand.Connection = dbconnection

            sSql = " select min(DAC_DESC) DiscAuthority, min(DCC_DESC) DiscountCategory from schemeip,DISCOUNTCATEGORY,DISCOUNTAUTHORITY where "
            sSql += " schemeip.SCC_DACODE=DISCOUNTAUTHORITY.DA_CODE(+) and "
            sSql += " schemeip.SCC_DCCODE=DISCOUNTCATEGORY.DC_CODE(+) and sc_code=?"
            dbCommand.CommandText = sSql
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("?", If(ScCode, ""))
            Using dbr As OleDbDataReader = dbCommand.ExecuteReader
                dtDetails.Load(dbr)
            End Using
            dbconnection.Close()
            Return dtDetails
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            dbCommand.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per non-cancelled receipt of type C or R against the bill that has a
    ''' positive discount. DCC_DESC is null when the receipt has no matching category.
    ''' </summary>
    Public Function GetReceiptDiscountCategory(dmcSlno As String) As DataTable
        Dim objData As New AppSettings()
        Dim dtDetails As DataTable
        Dim dbCommand As OleDbCommand
        Dim dbconnection As New OleDbConnection()
        dbCommand = New OleDbCommand()
        dtDetails = New DataTable()
        Dim sSql As String = ""
        Try
            dbconnection.ConnectionString = objData.GetConnectionString
            dbconnection.Open()
            dbCommand.Connection = dbconnection

            sSql = "Select Nvl(Irn_Discount,0) Discount,DCC_DESC From Ipreceipt,DISCOUNTCATEGORY Where Dmc_Slno = ? " &
                " and Ipreceipt.dc_code=DISCOUNTCATEGORY.dc_code(+) And Nvl(Irc_Cancel,'N') = 'N' And Ipreceipt.Dmc_Type In ('C','R') and NVL(Irn_Discount,0)>0 "
            dbCommand.CommandText = sSql
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.AddWithValue("?", If(dmcSlno, ""))
            Using dbr As OleDbDataReader = dbCommand.ExecuteReader
                dtDetails.Load(dbr)
            End Using
            dbconnection.Close()
            Return dtDetails
        Catch ex As Exception
            objData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing rather than an empty table, so callers must check for Nothing before
            ' reading rows.
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

End Class
