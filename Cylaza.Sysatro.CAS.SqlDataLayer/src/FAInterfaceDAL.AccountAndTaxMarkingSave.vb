' Saves account and tax markings for the accounting interface: each public method takes a list of
' DTOs and, inside one OleDb transaction, upserts one row per item by counting existing matches
' and then issuing an UPDATE or an INSERT. The cash, bank and credit methods share the
' TRANSACTIONTYPE table and take the mh_code key from the web session's "hoCode" entry, while the
' store and tax methods take mh_code from each DTO. Every statement uses positional "?"
' placeholders filled by SetQueryParameters, so argument order must match placeholder order. Each
' method returns True after commit, or False after logging an exception.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Collections.Generic
Imports System.Web


Partial Public Class FAInterfaceDAL

    ''' <summary>
    ''' Writes NACC_CODE for each cash posting type into TRANSACTIONTYPE under the session's hoCode.
    ''' An empty list commits an empty transaction and returns True; a Nothing list fails in the For
    ''' Each and returns False after logging.
    ''' </summary>
    Public Function SaveCashAc(ByVal __CashListDto As List(Of Cylaza.Sysatro.CAS.Core.FICashAc)) As Boolean
        Dim appsetting As New AppSettings
        Dim mTRANSACTION As OleDbTransaction
        ' One command object is reused for every statement; its text and parameters are replaced
        ' before each execution, so it keeps the transaction assigned below.
        Dim mCommand As OleDbCommand = New OleDbCommand
        Dim mConnection As OleDbConnection = New OleDbConnection
        Dim mResult As Integer
        Dim strInsertQuery As String = ""
        Try
            mConnection.ConnectionString = appsetting.GetConnectionString()
            mConnection.Open()
            mCommand.Connection = mConnection
            ' The transaction must be attached to the command before the first ExecuteScalar,
            ' because OleDb rejects commands that lack it while the connection has a pending local
            ' transaction.
            mTRANSACTION = mConnection.BeginTransaction
            mCommand.Transaction = mTRANSACTION

            For Each tempCash_dto As FICashAc In __CashListDto
                With tempCash_dto
                    mResult = 0
                    ' Counts rows matching the three-part key of posting type, module and session
                    ' hoCode; the count decides between INSERT and UPDATE for this item.
                    strInsertQuery = " select count ( *) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE =? "
                    strInsertQuery += " and MODULES_CODE =? and mh_code = ? "
                    mCommand.CommandText = strInsertQuery
                    ' HttpContext.Current.Session must exist, so this only works during a request
                    ' with session state; a missing hoCode entry is bound as an empty string by
                    ' SetQueryParameters.
                    SetQueryParameters(mCommand, .PostingType, .ModuleCode, HttpContext.Current.Session("hoCode"))
                    mResult = mCommand.ExecuteScalar
                    ' A count of zero inserts; a positive count updates every matching row. All
                    ' statements share one transaction, so a key repeated later in the same list
                    ' sees the row inserted earlier and takes the update branch, leaving the last
                    ' item's Nacccode in place.
                    If mResult <= 0 Or IsDBNull(mResult) Then
                        strInsertQuery = " insert into TRANSACTIONTYPE (POSTINGTYPE ,MODULES_CODE ,NACC_CODE,MH_CODE ) values ( ? , "
                        strInsertQuery += "? ,?,?) "
                        mCommand.CommandText = strInsertQuery
                        SetQueryParameters(mCommand, .PostingType, .ModuleCode, .Nacccode, HttpContext.Current.Session("hoCode"))
                        mCommand.ExecuteNonQuery()

                    Else
                        Dim strUpdateQuery As String = " UPDATE TRANSACTIONTYPE SET NACC_CODE=? WHERE POSTINGTYPE =?  "
                        strUpdateQuery += " and MODULES_CODE =? and mh_code = ? "
                        mCommand.CommandText = strUpdateQuery
                        ' Parameters follow placeholder order, not key order: NACC_CODE comes
                        ' first in the SET clause, so .Nacccode is passed first and the three key
                        ' values after it.
                        SetQueryParameters(mCommand, .Nacccode, .PostingType, .ModuleCode, HttpContext.Current.Session("hoCode"))
                        mCommand.ExecuteNonQuery()

                    End If
                End With
            Next
            ' Reached only after every item has been written; an exception anywhere in the loop
            ' jumps to Catch and skips this commit.
            mTRANSACTION.Commit()
            mConnection.Close()
            Return True
        Catch ex As Exception
            ' Logs class name, method name, message and the current request's raw URL through
            ' AppSettings.SaveTextToFile, then reports failure as False instead of rethrowing.
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            mCommand.Dispose()
            mConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Same upsert as SaveCashAc for bank account DTOs: each item's Nacccode is written to
    ''' TRANSACTIONTYPE under its PostingType, ModuleCode and the session's hoCode.
    ''' </summary>
    Public Function SaveBankAc(ByVal _BankListDto As List(Of Cylaza.Sysatro.CAS.Core.FIBankAc)) As Boolean
        Dim appsetting As New AppSettings
        Dim mTRANSACTION As OleDbTransaction
        Dim mCommand As OleDbCommand = New OleDbCommand
        Dim mConnection As OleDbConnection = New OleDbConnection
        Dim mResult As Integer
        Dim strInsertQuery As String = ""
        Try
            mConnection.ConnectionString = appsetting.GetConnectionString()
            mConnection.Open()
            mCommand.Connection = mConnection
            mTRANSACTION = mConnection.BeginTransaction
            mCommand.Transaction = mTRANSACTION

            For Each tempBank_dto As FIBankAc In _BankListDto
                With tempBank_dto
                    mResult = 0

                    strInsertQuery = " select count ( *) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE =? "
                    strInsertQuery += " and MODULES_CODE =? and mh_code = ? "
                    mCommand.CommandText = strInsertQuery
                    SetQueryParameters(mCommand, .PostingType, .ModuleCode, HttpContext.Current.Session("hoCode"))
                    mResult = mCommand.ExecuteScalar
                    ' Zero matches inserts a new row; otherwise NACC_CODE is overwritten, with
                    ' .Nacccode passed first to match the SET placeholder.
                    If mResult <= 0 Or IsDBNull(mResult) Then
                        strInsertQuery = " insert into TRANSACTIONTYPE (POSTINGTYPE ,MODULES_CODE ,NACC_CODE,MH_CODE ) values ( ? , "
                        strInsertQuery += "? ,?,?) "
                        mCommand.CommandText = strInsertQuery
                        SetQueryParameters(mCommand, .PostingType, .ModuleCode, .Nacccode, HttpContext.Current.Session("hoCode"))
                        mCommand.ExecuteNonQuery()

                    Else
                        Dim strUpdateQuery As String = " UPDATE TRANSACTIONTYPE SET NACC_CODE=? WHERE POSTINGTYPE =?  "
                        strUpdateQuery += " and MODULES_CODE =? and mh_code = ? "
                        mCommand.CommandText = strUpdateQuery
                        SetQueryParameters(mCommand, .Nacccode, .PostingType, .ModuleCode, HttpContext.Current.Session("hoCode"))
                        mCommand.ExecuteNonQuery()

                    End If
                End With
            Next
            mTRANSACTION.Commit()
            mConnection.Close()
            Return True
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            mCommand.Dispose()
            mConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Same upsert again for credit account DTOs; the three TRANSACTIONTYPE methods differ only in
    ''' the DTO type they iterate, so a change to that table's key or columns has to be made in all
    ''' three.
    ''' </summary>
    Public Function SaveCreditAc(ByVal _CreditListDto As List(Of Cylaza.Sysatro.CAS.Core.FICreditAc)) As Boolean
        Dim appsetting As New AppSettings
        Dim mTRANSACTION As OleDbTransaction
        Dim mCommand As OleDbCommand = New OleDbCommand
        Dim mConnection As OleDbConnection = New OleDbConnection
        Dim mResult As Integer
        Dim strInsertQuery As String = ""
        Try
            mConnection.ConnectionString = appsetting.GetConnectionString()
            mConnection.Open()
            mCommand.Connection = mConnection
            mTRANSACTION = mConnection.BeginTransaction
            mCommand.Transaction = mTRANSACTION

            For Each tempCredit_dto As FICreditAc In _CreditListDto
                With tempCredit_dto
                    mResult = 0

                    strInsertQuery = " select count ( *) ll_cnt from TRANSACTIONTYPE where POSTINGTYPE =? "
                    strInsertQuery += " and MODULES_CODE =? and mh_code = ? "
                    mCommand.CommandText = strInsertQuery
                    SetQueryParameters(mCommand, .PostingType, .ModuleCode, HttpContext.Current.Session("hoCode"))
                    mResult = mCommand.ExecuteScalar
                    If mResult <= 0 Or IsDBNull(mResult) Then
                        strInsertQuery = " insert into TRANSACTIONTYPE (POSTINGTYPE ,MODULES_CODE ,NACC_CODE,MH_CODE ) values ( ? , "
                        strInsertQuery += "? ,?,?) "
                        mCommand.CommandText = strInsertQuery
                        SetQueryParameters(mCommand, .PostingType, .ModuleCode, .Nacccode, HttpContext.Current.Session("hoCode"))
                        mCommand.ExecuteNonQuery()

                    Else
                        Dim strUpdateQuery As String = " UPDATE TRANSACTIONTYPE SET NACC_CODE=? WHERE POSTINGTYPE =?  "
                        strUpdateQuery += " and MODULES_CODE =? and mh_code = ? "
                        mCommand.CommandText = strUpdateQuery
                        SetQueryParameters(mCommand, .Nacccode, .PostingType, .ModuleCode, HttpContext.Current.Session("hoCode"))
                        mCommand.ExecuteNonQuery()

                    End If
                End With
            Next
            mTRANSACTION.Commit()
            mConnection.Close()
            Return True
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            mCommand.Dispose()
            mConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Upserts Storemark rows keyed by St_Code, MH_CODE and Mc_Code, taking all three from the DTO
    ''' rather than the session.
    ''' </summary>
    Public Function SaveStoremark(ByVal FAInterfacePurList As List(Of Cylaza.Sysatro.CAS.Core.FIPurchaseTax)) As Boolean
        Dim appsetting As New AppSettings
        Dim mTRANSACTION As OleDbTransaction
        Dim mCommand As OleDbCommand = New OleDbCommand
        Dim mConnection As OleDbConnection = New OleDbConnection
        Dim strQuery As String = ""
        Dim mResult As Int32 = 0


        Try
            mConnection.ConnectionString = appsetting.GetConnectionString()
            mConnection.Open()
            mCommand.Connection = mConnection
            mTRANSACTION = mConnection.BeginTransaction
            mCommand.Transaction = mTRANSACTION
            For Each tempFAInterface_Dto As FIPurchaseTax In FAInterfacePurList
                With tempFAInterface_Dto
                    strQuery = " Select Count(*) From Storemark Where St_Code=? and MH_CODE= ? And Mc_Code=? "
                    mCommand.CommandText = strQuery
                    SetQueryParameters(mCommand, .st_code, .mh_code, .mc_code)
                    mResult = mCommand.ExecuteScalar
                    ' On an existing row only St_Acc and Stn_Retac change; St_Name is written only
                    ' when the row is first inserted.
                    If mResult > 0 Then
                        strQuery = " Update Storemark SET St_Acc=?, "
                        strQuery += " Stn_Retac =? "
                        strQuery += " WHERE St_Code=? AND MH_CODE=? and Mc_Code=? "
                        mCommand.CommandText = strQuery
                        ' Five values for five placeholders: the two SET columns, then st_code,
                        ' mh_code and mc_code in WHERE order.
                        SetQueryParameters(mCommand, .st_acc, .stn_retac, .st_code, .mh_code, .mc_code)
                        mCommand.ExecuteNonQuery()

                    Else
                        strQuery = " INSERT INTO Storemark (St_Code,St_Name,Mc_Code,St_Acc,Stn_Retac,MH_CODE ) "
                        strQuery += " VALUES (?,?,?,?," & " ?,?) "
                        mCommand.CommandText = strQuery
                        ' Order follows the column list, so mc_code is third and mh_code last
                        ' here, unlike the WHERE clauses where mh_code precedes mc_code.
                        SetQueryParameters(mCommand, .st_code, .st_name, .mc_code, .st_acc, .stn_retac, .mh_code)
                        mCommand.ExecuteNonQuery()

                    End If
                End With
            Next
            mTRANSACTION.Commit()
            mConnection.Close()
            Return True
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            mCommand.Dispose()
            mConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Upserts storetaxmark rows keyed by tx_code, MH_CODE and st_code, writing ten purchase and
    ''' purchase-return account codes: plain, cess, CGST, SGST and IGST for each.
    ''' </summary>
    Public Function SaveItemTax(ByVal FAInterfaceTaxList As List(Of Cylaza.Sysatro.CAS.Core.FLTaxMarking)) As Boolean
        Dim appsetting As New AppSettings
        Dim mTRANSACTION As OleDbTransaction
        Dim mCommand As OleDbCommand = New OleDbCommand
        Dim mConnection As OleDbConnection = New OleDbConnection
        Dim strQuery As String = ""
        Dim mResult As Int32 = 0

        Try
            mConnection.ConnectionString = appsetting.GetConnectionString()
            mConnection.Open()
            mCommand.Connection = mConnection
            mTRANSACTION = mConnection.BeginTransaction
            mCommand.Transaction = mTRANSACTION
            For Each tempFAInterface_Dto As FLTaxMarking In FAInterfaceTaxList
                With tempFAInterface_Dto
                    ' The UPDATE below lists the same key as St_Code, MH_CODE, tx_code, and its
                    ' parameters follow that order rather than this one.
                    strQuery = " Select Count(*) From storetaxmark Where tx_code=? and MH_CODE= ? And st_code=? "
                    mCommand.CommandText = strQuery
                    SetQueryParameters(mCommand, .TX_CODE, .mh_code, .st_code)
                    mResult = mCommand.ExecuteScalar
                    If mResult > 0 Then
                        strQuery = " Update storetaxmark SET Nacc_Codepurchase=?, "
                        strQuery += " NACC_CODEPURCHASECESS =? ,"
                        strQuery += " Nacc_Codepurchasecgst=?, "
                        strQuery += " Nacc_Codepurchasesgst=?, "
                        strQuery += " NACC_CODEPURCHASEIGST=?,"
                        strQuery += " Nacc_Codepurchaseret=?,"
                        strQuery += " Nacc_Codepurchaseretcess=?,"

                        strQuery += " Nacc_Codepurchaseretcgst=?,"
                        strQuery += " Nacc_Codepurchaseretsgst=?,"
                        strQuery += " NACC_CODEPURCHASERETIGST=?"
                        strQuery += " WHERE St_Code=? AND MH_CODE=? and tx_code=? "
                        mCommand.CommandText = strQuery
                        ' Thirteen values for thirteen placeholders: the ten SET columns in
                        ' statement order, then st_code, mh_code and TX_CODE as in the WHERE
                        ' clause.
                        SetQueryParameters(mCommand, .NACC_CODEPURCHASE, .NACC_CODEPURCHASECESS, .NACC_CODEPURCHASECGST, .NACC_CODEPURCHASESGST, .NACC_CODEPURCHASEIGST,
                                           .NACC_CODEPURCHASERET, .NACC_CODEPURCHASERETCESS, .NACC_CODEPURCHASERETCGST, .NACC_CODEPURCHASERETSGST, .NACC_CODEPURCHASERETIGST,
                                           .st_code, .mh_code, .TX_CODE)
                        mCommand.ExecuteNonQuery()

                    Else
                        ' MH_CODE sits fifth in this column list, between the cess and CGST
                        ' purchase columns, and .mh_code is passed fifth below to match; moving a
                        ' column here needs the same move in the SetQueryParameters call.
                        strQuery = " INSERT INTO storetaxmark (St_Code,tx_code,Nacc_Codepurchase,NACC_CODEPURCHASECESS,MH_CODE,Nacc_Codepurchasecgst, "
                        strQuery += " Nacc_Codepurchasesgst,NACC_CODEPURCHASEIGST,Nacc_Codepurchaseret,Nacc_Codepurchaseretcess,Nacc_Codepurchaseretcgst, "
                        strQuery += " Nacc_Codepurchaseretsgst,NACC_CODEPURCHASERETIGST ) "
                        strQuery += " VALUES (?,?,?,?,"
                        strQuery += " ?,?,?,?, "
                        strQuery += " ?,?,?,?, "
                        strQuery += " ?)"
                        mCommand.CommandText = strQuery
                        SetQueryParameters(mCommand, .st_code, .TX_CODE, .NACC_CODEPURCHASE, .NACC_CODEPURCHASECESS,
                                           .mh_code, .NACC_CODEPURCHASECGST, .NACC_CODEPURCHASESGST, .NACC_CODEPURCHASEIGST,
                                           .NACC_CODEPURCHASERET, .NACC_CODEPURCHASERETCESS, .NACC_CODEPURCHASERETCGST, .NACC_CODEPURCHASERETSGST,
                                           .NACC_CODEPURCHASERETIGST)
                        mCommand.ExecuteNonQuery()

                    End If
                    ' Logs the SQL text of whichever statement just ran, without its parameter
                    ' values, once per item, passing Nothing as the exception.
                    appsetting.SaveTextToFile(strQuery, Nothing, "", "")
                End With
            Next
            mTRANSACTION.Commit()
            mConnection.Close()
            Return True
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            mCommand.Dispose()
            mConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Rebinds a reused command's parameters for its next statement. OleDb matches "?" placeholders
    ''' by position, not by name, so every parameter can share the name "?" as long as values arrive
    ''' in placeholder order.
    ''' </summary>
    Private Shared Sub SetQueryParameters(ByVal command As OleDbCommand, ByVal ParamArray values() As Object)
        ' Clearing first matters because the command is reused; parameters left from the previous
        ' statement would otherwise shift or add to the positions.
        command.Parameters.Clear()
        For Each value As Object In values
            ' Concatenating with "" turns each value into a string, so Nothing becomes an empty
            ' string and numbers are sent as text; a value of 5 is bound as "5" and left to the
            ' provider to convert to the column type.
            command.Parameters.AddWithValue("?", "" & value)
        Next
    End Sub

End Class
