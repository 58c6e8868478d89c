' Reads and updates credit bills (CANBILLMAST) and their collection receipts (canrecpmast header,
' CANRECPDETL lines) through OleDb against an Oracle database, as the use of dual, sysdate and (+)
' joins shows. Each method opens its own connection from AppSettings.GetConnectionString, runs its
' SQL and disposes the command and connection in Finally, so no state is shared between calls and
' none depends on another having run first. Query methods load the reader into a new DataTable. On
' any exception they log through AppSettings.SaveTextToFile, including the current request URL,
' and return Nothing, while CancelBill returns False after rolling back.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Public Class DietaryCrBillCollectionDAL

    ''' <summary>
    ''' Returns bills with an unpaid balance, newest bill date first, with the balance exposed as
    ''' column amtdue. Callers must tell Nothing (failure) apart from an empty table (no open
    ''' bills).
    ''' </summary>
    Public Function LoadCanbill(Optional ByVal _fltrval As String = "") As DataTable
        Dim obj_settings As New AppSettings
        Dim obj_con As New OleDbConnection
        Dim obj_dietrycrbillcoll As New OleDbCommand
        Dim obj_Dt As New DataTable

        Try
            obj_con.ConnectionString = obj_settings.GetConnectionString
            obj_con.Open()
            obj_dietrycrbillcoll.Connection = obj_con


            Dim _strSQL As String = " SELECT CM_NO, "
            _strSQL += "       CMC_slno, "
            _strSQL += "       CMd_date, "
            _strSQL += "       CMc_name,"
            ' Balance left on the bill. For example, a net amount of 1000 with 400 already
            ' collected gives amtdue 600.
            _strSQL += "       CMn_netamt - CMn_outcoll amtdue, "
            _strSQL += "       pt_no "
            _strSQL += " ,em_code "
            _strSQL += "  FROM CANBILLMAST "
            ' Keeps only bills of type 'R' that still have money owed. A bill with 1000 net and
            ' 1000 collected gives 0 and is left out.
            _strSQL += " WHERE CMc_cacr = 'R' AND (CMn_netamt - CMn_outcoll) > 0 "
            ' The filter is pasted verbatim after AND, with no parameters. It must be a complete
            ' SQL condition on CANBILLMAST columns, for example "cu_code = '...'", and it lands
            ' before the ORDER BY clause.
            If (String.IsNullOrEmpty(_fltrval) = False) Then
                _strSQL = _strSQL + " AND " + _fltrval

            End If
            _strSQL += " order by cmd_date desc"
            obj_dietrycrbillcoll.CommandText = _strSQL
            ' The Using block closes the reader before the connection is closed. DataTable.Load
            ' takes its columns from the reader, so the column aliases above become the DataTable
            ' column names.
            Using obj_DtDietrycrbillcoll As OleDbDataReader = obj_dietrycrbillcoll.ExecuteReader
                obj_Dt.Load(obj_DtDietrycrbillcoll)
            End Using
            obj_con.Close()
            Return obj_Dt

        Catch ex As Exception
            obj_settings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                       & " , Exception: " & ex.Message & " Exception Path : " _
                                       & HttpContext.Current.Request.RawUrl _
                                       & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' On failure the caller gets Nothing, not an empty table.
            Return Nothing
        Finally
            ' Runs after the Return in both Try and Catch. Disposing the connection also closes it
            ' when an exception skipped the Close call.
            obj_dietrycrbillcoll.Dispose()
            obj_con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Asks the database function GEN_CANRECEIPTNO for the next receipt number for the outlet held
    ''' in the session.
    ''' </summary>
    Public Function GetReceiptNo() As String

        Dim obj_settings As New AppSettings
        Dim obj_con As New OleDbConnection
        Dim ObjCmd As New OleDbCommand


        Try
            obj_con.ConnectionString = obj_settings.GetConnectionString
            obj_con.Open()
            ObjCmd.Connection = obj_con

            Dim _strSQL As String

            ' OleDb binds the ? placeholder by position, so the single parameter added below feeds
            ' the function's only argument.
            _strSQL = "select GEN_CANRECEIPTNO(?) from dual"

            ObjCmd.CommandText = _strSQL
            ' A missing OutletCode session value is sent as an empty string instead of Nothing.
            ObjCmd.Parameters.AddWithValue("OutletCode", If(HttpContext.Current.Session("OutletCode"), ""))
            Dim _scalar As Object = ObjCmd.ExecuteScalar
            ' IIf evaluates both branches, which is harmless here. A DBNull result becomes "". If
            ' the query returns no row, _scalar is Nothing and RecNo ends up Nothing.
            Dim RecNo As String = IIf(IsDBNull(_scalar), "", _scalar)

            ' Both the DBNull and the no-row case fall back to "000001". An empty result therefore
            ' never reaches the caller.
            If (String.IsNullOrEmpty(RecNo)) Then

                RecNo = "000001"
            End If

            Return RecNo
           
        Catch ex As Exception
            obj_settings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                      & " , Exception: " & ex.Message & " Exception Path : " _
                                      & HttpContext.Current.Request.RawUrl _
                                      & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' A database error returns Nothing rather than the "000001" default. Callers must
            ' handle both outcomes.
            Return Nothing
        Finally
            ObjCmd.Dispose()
            obj_con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists receipts of type 'R' that belong to a customer, newest serial number first, together
    ''' with customer and user names. The optional filter is appended verbatim after AND, just as in
    ''' LoadCanbill.
    ''' </summary>
    Public Function Loadbill(Optional ByVal _fltrval As String = "") As DataTable
        Dim obj_settings As New AppSettings
        Dim obj_con As New OleDbConnection
        Dim obj_dietrycrbillcoll As New OleDbCommand
        Dim obj_Dt As New DataTable

        Try
            obj_con.ConnectionString = obj_settings.GetConnectionString
            obj_con.Open()
            obj_dietrycrbillcoll.Connection = obj_con


            Dim _strSQL As String = "  SELECT"
            _strSQL += " pr_no,"
            ' The date comes back as dd/mm/yyyy text. Sorting on this column in the DataTable is
            ' therefore by string, not by date.
            _strSQL += " to_char(prd_date,'dd/mm/yyyy') prd_date,"
            _strSQL += " PRC_type,"
            _strSQL += "pt_no,"
            _strSQL += "cuc_name,"
            _strSQL += "  prn_amount,"
            _strSQL += " USERS.US_CODE,"
            _strSQL += " prc_cancel,prc_slno,canrecpmast.cu_code,"
            _strSQL += " USERS.USC_NAME "
            _strSQL += " FROM "
            _strSQL += "canrecpmast,"
            _strSQL += "customer,"
            _strSQL += "  users "
            _strSQL += "  WHERE "
            ' Oracle (+) outer joins keep a receipt even when its customer or user row is missing.
            ' In that case cuc_name, US_CODE and USC_NAME are null.
            _strSQL += " canrecpmast.CU_CODE = customer.CU_CODE(+)"
            _strSQL += "  AND canrecpmast.US_CODE = users.US_CODE(+)"


            _strSQL += "  AND canrecpmast.PRC_TYPE = 'R'"
            _strSQL += "  AND canrecpmast.CU_CODE is not null "


            If (String.IsNullOrEmpty(_fltrval) = False) Then
                _strSQL = _strSQL + " AND " + _fltrval

            End If
            ' Ordered by receipt serial number rather than date, so receipts sharing a date still
            ' come out in a fixed order.
            _strSQL += " order by prc_slno desc"
            obj_dietrycrbillcoll.CommandText = _strSQL
            Using obj_DtDietrycrbillcoll As OleDbDataReader = obj_dietrycrbillcoll.ExecuteReader
                obj_Dt.Load(obj_DtDietrycrbillcoll)
            End Using
            obj_con.Close()
            Return obj_Dt

        Catch ex As Exception
            obj_settings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                       & " , Exception: " & ex.Message & " Exception Path : " _
                                       & HttpContext.Current.Request.RawUrl _
                                       & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obj_dietrycrbillcoll.Dispose()
            obj_con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the bills that one receipt (serial _billno) paid for one customer, with each bill's
    ''' balance and the amount this receipt collected.
    ''' </summary>
    Public Function GetBillDetails(ByVal _cucode As String, ByVal _billno As String) As DataTable
        Dim obj_settings As New AppSettings
        Dim obj_con As New OleDbConnection
        Dim obj_dietrycrbillcoll As New OleDbCommand
        Dim obj_Dt As New DataTable

        Try
            obj_con.ConnectionString = obj_settings.GetConnectionString
            obj_con.Open()
            obj_dietrycrbillcoll.Connection = obj_con

            Dim _strSQL As String = "  SELECT"
            _strSQL += " CM_NO,"
            _strSQL += " CMC_slno,"
            _strSQL += "  CMD_DATE,"
            ' Adds this receipt's amount back onto the current balance, which gives the balance
            ' before the receipt. For example, net 500, collected 300 and this receipt 200 give
            ' amtdue 400 and collectedamt 200.
            _strSQL += " CMc_name,CMn_netamt - CMn_outcoll+CANRECPDETL.prn_amount amtdue, "
            _strSQL += " CANRECPDETL.prn_amount collectedamt,"
            _strSQL += " CANBILLMAST.pt_no,"
            _strSQL += " em_code "
            _strSQL += " FROM "
            _strSQL += " CANBILLMAST,CANRECPDETL,canrecpmast "
            _strSQL += " WHERE"
            ' Positional ? placeholders: cucode must be added first and billno second, matching
            ' the order of the parameters below.
            _strSQL += " CANBILLMAST.cu_code = ?"
            _strSQL += "  and CANRECPDETL.PRC_SLNO=canrecpmast.PRC_SLNO"
            _strSQL += "  and CANRECPDETL.RPC_SLNO= canbillmast.CMC_SLNO"
            _strSQL += "  and canrecpmast.PRC_SLNO =?"

            _strSQL += "  ORDER BY"
            _strSQL += "  cmd_date DESC"

            obj_dietrycrbillcoll.CommandText = _strSQL
            obj_dietrycrbillcoll.Parameters.AddWithValue("cucode", If(_cucode, ""))
            obj_dietrycrbillcoll.Parameters.AddWithValue("billno", If(_billno, ""))
            Using obj_DtDietrycrbillcoll As OleDbDataReader = obj_dietrycrbillcoll.ExecuteReader
                obj_Dt.Load(obj_DtDietrycrbillcoll)
            End Using
            obj_con.Close()
            Return obj_Dt

        Catch ex As Exception
            obj_settings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                       & " , Exception: " & ex.Message & " Exception Path : " _
                                       & HttpContext.Current.Request.RawUrl _
                                       & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obj_dietrycrbillcoll.Dispose()
            obj_con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Marks one receipt cancelled ('C') and stamps prd_eddate on both its detail lines and its
    ''' header. It returns True only when both updates commit.
    ''' </summary>
    Public Function CancelBill(ByVal _billno As String) As Boolean

        Dim obj_tran As OleDbTransaction
        Dim obj_settings As New AppSettings
        Dim obj_result, _result As Integer
        Dim obj_Dt As New DataTable
        Dim obj_con As New OleDbConnection
        Dim obj_upcn As New OleDbCommand
        Dim _strSQL As String
        _result = 0
        Try
            obj_con.ConnectionString = obj_settings.GetConnectionString
            obj_con.Open()
            obj_upcn.Connection = obj_con
            ' Both updates run in one transaction, so the header and its lines are either
            ' cancelled together or left unchanged.
            obj_tran = obj_con.BeginTransaction()
            obj_upcn.Transaction = obj_tran

            _strSQL = "update CANRECPDETL set prc_cancel='C',prd_eddate=sysdate where prc_slno= ?"
            obj_upcn.CommandText = _strSQL
            obj_upcn.Parameters.AddWithValue("billno", If(_billno, ""))
            obj_upcn.ExecuteNonQuery()
            ' The command keeps the billno parameter added for the first statement. Changing only
            ' CommandText lets the same value bind to this statement's single ?.
            _strSQL = "update CANRECPMAST set prc_cancel='C',prd_eddate=sysdate  where prc_slno = ?"
            obj_upcn.CommandText = _strSQL
            obj_upcn.ExecuteNonQuery()
            ' The statements do not check how many rows they changed. An unknown serial number
            ' still commits and returns True.
            obj_tran.Commit()
            obj_con.Close()
            Return True
        Catch ex As Exception
            ' The updates are undone before logging, and the caller gets False.
            If obj_tran IsNot Nothing Then
                If obj_tran IsNot Nothing Then obj_tran.Rollback()
            End If

            obj_settings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                         & " , Exception: " & ex.Message & " Exception Path : " _
                                         & HttpContext.Current.Request.RawUrl _
                                         & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            obj_upcn.Dispose()
            obj_con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists each customer that has at least one bill recorded under the given em_code.
    ''' </summary>
    Public Function GetcustomerDetail(ByVal emcode As String) As DataTable
        Dim obj_settings As New AppSettings
        Dim obj_con As New OleDbConnection
        Dim obj_dietrycrbillcoll As New OleDbCommand
        Dim obj_Dt As New DataTable

        Try
            obj_con.ConnectionString = obj_settings.GetConnectionString
            obj_con.Open()
            obj_dietrycrbillcoll.Connection = obj_con


            ' DISTINCT collapses a customer with many bills into one row. The inner join drops
            ' bills whose customer row does not exist.
            Dim _strSQL As String = "select distinct customer.cu_code," _
                                    + "customer.CUC_NAME from canbillmast,customer" _
                                    + " where  customer.cu_code=canbillmast.cu_code and" _
                                    + " canbillmast.EM_CODE=? and" _
                                    + " canbillmast.CU_CODE is not null"
         

            obj_dietrycrbillcoll.CommandText = _strSQL
            obj_dietrycrbillcoll.Parameters.AddWithValue("emcode", If(emcode, ""))
            Using obj_DtDietrycrbillcoll As OleDbDataReader = obj_dietrycrbillcoll.ExecuteReader
                obj_Dt.Load(obj_DtDietrycrbillcoll)
            End Using
            obj_con.Close()
            Return obj_Dt

        Catch ex As Exception
            obj_settings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name _
                                       & " , Exception: " & ex.Message & " Exception Path : " _
                                       & HttpContext.Current.Request.RawUrl _
                                       & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            obj_dietrycrbillcoll.Dispose()
            obj_con.Dispose()
        End Try
    End Function

End Class
