' Reads, for one hospital, how master records such as customers, banks, suppliers, users,
' procedure categories, lab outlets, medicine categories and taxes are linked to ledger accounts,
' and returns each result as a new DataTable. Each method opens its own OleDb connection from the
' AppSettings connection string. It builds the SQL text piece by piece, adding one positional
' parameter for each ? placeholder in the order the placeholders appear. It then loads the reader
' into the table and disposes the command and connection in Finally. The mapping queries
' outer-join the account tables, so an unmapped record comes back with null account columns, and
' the pending filters test for exactly those nulls. No state is kept between calls; each call is
' independent.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core.Configuration.SettingBO

Partial Public Class FAInterfaceDAL
#Region " Customer Mapping -- Normal Screen"
    ''' <summary>
    ''' Returns customers registered for the hospital in Customer_multi, along with the account
    ''' mapped to each one in customermark and that account's description. The hospital test on B
    ''' carries no (+), so customers without a Customer_multi row for this hospital are excluded.
    ''' Customers that are registered but have no mark still appear, with null account columns.
    ''' </summary>
    Public Function GetCustomerMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        ' Supplies both the connection string and the log writer used in Catch. A new instance is
        ' created per call.
        Dim objAppSet As New AppSettings
        Dim cnMaster As New OleDb.OleDbConnection
        Dim cmdMaster As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        Dim dtMaster As New DataTable

        Try
            cnMaster.ConnectionString = objAppSet.GetConnectionString
            cnMaster.Open()

            cmdMaster.Connection = cnMaster
            sSQL = " Select A.CU_CODE,A.CUC_NAME,B.mh_code,C.NACC_CODE,D.cacc_desc from  "
            sSQL &= "customer A,Customer_multi B, customermark C,Acc_accounts D where A.CU_CODE=B.CU_CODE and  "
            ' The (+) marks the optional side of each outer join, so a customer with no mark keeps
            ' its row with a null NACC_CODE and cacc_desc. The mark is matched on both customer
            ' and hospital, so a mark that belongs to another hospital does not count.
            sSQL &= "B.CU_CODE=C.CU_CODE(+) and B.MH_CODE=c.mh_code(+) and C.nacc_code=D.nacc_code(+)  "
            sSQL &= " and B.mh_code=?"
            ' OleDb binds ? placeholders by position, not by parameter name, so parameters must be
            ' added in the same order their placeholders occur in the text. A null hospital code
            ' is sent as an empty string.
            cmdMaster.Parameters.AddWithValue("HospitalCode", If(HospitalCode, ""))

            ' Any non-empty alltype skips the filter and ignores bPendingOnly, so both mapped and
            ' unmapped customers are returned.
            If alltype = "" Then
                If bPendingOnly = True Then
                    ' Pending means no account is mapped yet. This relies on the outer join
                    ' leaving NACC_CODE null when no mark row exists.
                    sSQL &= " and C.NACC_CODE is null "
                Else
                    sSQL &= " and C.NACC_CODE is not null "
                End If
            End If

            ' In VB a Nothing string compares equal to "", so a Nothing keyword makes the <> test
            ' False and the search clause is skipped.
            If Not IsNothing(strSearchKeywd) And strSearchKeywd <> "" Then
                ' The search is a case-insensitive contains match: "ram" matches "ABRAHAM".
                ' Because the keyword is concatenated into the pattern, any % or _ it contains
                ' acts as a wildcard. Its parameter is added after the hospital code, which
                ' matches the placeholder order.
                sSQL &= "AND UPPER(A.CUC_NAME) LIKE UPPER('%' || ? || '%') "
                cmdMaster.Parameters.AddWithValue("SearchKeywd", strSearchKeywd)
            End If

            sSQL &= "order by A.CUC_NAME "

            cmdMaster.CommandText = sSQL

            'Master Data loading
            Using dReader = cmdMaster.ExecuteReader()
                ' Load reads the whole result. The Using block then closes the reader before the
                ' connection is closed.
                dtMaster.Load(dReader)
            End Using

            cnMaster.Close()

            Return dtMaster

        Catch ex As Exception
            ' Only the message is logged. The exception is then rethrown with the method name, and
            ' the original is kept as InnerException so callers still have the stack.
            objAppSet.SaveTextToFile("FAInterfaceDAL GetCustomerMapping:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetCustomerMapping", ex)
        Finally
            ' Finally runs on both success and failure, so the command and connection are released
            ' even when Open or the query throws.
            cmdMaster.Dispose()
            cnMaster.Dispose()
        End Try
    End Function

#End Region

#Region "Bank Mapping"
    ''' <summary>
    ''' Lists every bank in bankmast together with its BankMark account for the hospital, if one
    ''' exists. A bank with no mark comes back with null BKN_NACCCODE and CACC_DESC.
    ''' </summary>
    Public Function GetBankMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        Dim objAppSet As New AppSettings
        Dim cnMaster As New OleDb.OleDbConnection
        Dim cmdMaster As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        Dim dtMaster As New DataTable

        Try
            cnMaster.ConnectionString = objAppSet.GetConnectionString
            cnMaster.Open()

            cmdMaster.Connection = cnMaster
            sSQL = " Select A.BKC_CODE, A.BKC_DESC, A.BKC_STATUS,B.BKN_NACCCODE,B.MH_CODE,C.CACC_DESC from bankmast A, BankMark B, Acc_accounts C where  "
            sSQL &= "A.BKC_CODE=B.BKC_CODE(+) "
            ' The same hospital code is bound twice, because each ? consumes its own parameter in
            ' order.
            sSQL &= " and A.Bkc_Mhcode(+)=? "
            cmdMaster.Parameters.AddWithValue("HospitalCode1", If(HospitalCode, ""))
            ' Putting (+) on the hospital test keeps it inside the outer join. A bank that is
            ' marked only for another hospital therefore still appears, with null mark columns,
            ' instead of being dropped.
            sSQL &= "and B.MH_CODE(+)=? "
            cmdMaster.Parameters.AddWithValue("HospitalCode2", If(HospitalCode, ""))
            sSQL &= "and B.BKN_NACCCODE=C.nacc_code(+) "

            If alltype = "" Then
                If bPendingOnly = True Then
                    ' Pending banks are those with no account for this hospital, which includes
                    ' banks with no BankMark row at all.
                    sSQL &= "and  B.BKN_NACCCODE is null "
                Else
                    sSQL &= "and  B.BKN_NACCCODE is not null "
                End If
            End If

            If Not IsNothing(strSearchKeywd) And strSearchKeywd <> "" Then
                sSQL &= "AND UPPER(A.BKC_DESC) LIKE UPPER('%' || ? || '%') "
                cmdMaster.Parameters.AddWithValue("SearchKeywd", strSearchKeywd)
            End If
            sSQL = sSQL & "order by A.BKC_DESC "

            cmdMaster.CommandText = sSQL

            'Master Data loading
            Using dReader = cmdMaster.ExecuteReader()
                dtMaster.Load(dReader)
            End Using

            cnMaster.Close()

            Return dtMaster

        Catch ex As Exception
            objAppSet.SaveTextToFile("FAInterfaceDAL GetBankMapping:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetBankMapping", ex)
        Finally
            cmdMaster.Dispose()
            cnMaster.Dispose()
        End Try
    End Function
#End Region

#Region " IP Mapping "

    ''' <summary>
    ''' Returns one row per procedure category. Each row combines the inpatient accounts from IPMARK
    ''' (account and discount account) with the outpatient surgery accounts from OPSURGERYMARK for
    ''' the hospital.
    ''' </summary>
    Public Function GetIPMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal ProcCategoryCode As String = "", _
                                 Optional ByVal DepartmentCode As String = "", Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        Dim objAppSet As New AppSettings
        Dim cnMaster As New OleDb.OleDbConnection
        Dim cmdMaster As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        Dim dtMaster As New DataTable

        Try
            cnMaster.ConnectionString = objAppSet.GetConnectionString()
            cnMaster.Open()

            cmdMaster.Connection = cnMaster
            ' Each UNION branch fills only its own columns and leaves the other side's as
            ' null. Grouping by category with Min then folds an IP row and an OP
            ' row into one. Example: the IP branch gives ipcode 'X' and opcode null, and the
            ' OP branch gives ipcode null and opcode 'Y', so the grouped row holds 'X' and
            ' 'Y'. MH_CODE is taken with Min as well, so a branch with no mark row for the
            ' hospital does not split the category into two rows.
            sSQL = "  Select  PC_CODE,PCC_DESC ,Min(MH_CODE) MH_CODE,Min(ipcode) ipcode,Min(ipdesc) ipdesc,Min(NACC_CODE_DISCip) NACC_CODE_DISCip, Min(CACC_DESC_DISCip) CACC_DESC_DISCip, Min(opcode) opcode,"
            sSQL &= "  Min(opdesc)  opdesc, Min(opdisccode) opdisccode, Min(opdiscdesc) opdiscdesc From( "
            sSQL &= " Select   A.PC_CODE PC_CODE,A.PCC_DESC PCC_DESC,B.MH_CODE,C.NACC_CODE ipcode,C.CACC_DESC ipdesc,"
            sSQL &= "D.NACC_CODE NACC_CODE_DISCip,D.CACC_DESC CACC_DESC_DISCip,null opcode,null opdesc,null opdisccode,null opdiscdesc  "
            sSQL &= "FROM PROCATEGORY A,IPMARK B, ACC_ACCOUNTS C, "
            sSQL &= "ACC_ACCOUNTS D WHERE A.PC_CODE=B.PC_CODE(+) AND "
            ' The hospital test carries (+), so categories with no mark for this hospital still
            ' yield a branch row with null account columns.
            sSQL &= "B.ACIP=C.NACC_CODE(+) AND B.ACIP_DIS=D.NACC_CODE(+) AND B.MH_CODE(+)=?   "
            ' Parameters for the two UNION branches are added in placeholder order: hospital, then
            ' category, then keyword for the first branch, and the same again for the second. A
            ' filter added to one branch needs its parameter added at the matching point.
            cmdMaster.Parameters.AddWithValue("HospitalCode1", If(HospitalCode, ""))


            If alltype = "" Then
                If bPendingOnly = True Then
                    ' A branch row counts as pending when either its main or its discount account
                    ' is missing. The filter runs inside each branch before grouping. For example,
                    ' if a category's IP accounts are both mapped but its OP discount is missing,
                    ' pending mode drops the IP row and keeps the OP row, so the grouped row shows
                    ' a null ipcode even though IP is mapped.
                    sSQL &= " AND (C.NACC_CODE IS NULL OR D.NACC_CODE IS NULL) "
                Else
                    ' In mapped mode a branch row survives when at least one of its two accounts
                    ' is set.
                    sSQL &= " AND (C.NACC_CODE IS NOT NULL OR D.NACC_CODE IS NOT NULL) "
                End If
            End If

            ' Restricts both branches to a single category. The same test is repeated in the
            ' second branch so the UNION stays consistent.
            If Not String.IsNullOrEmpty(ProcCategoryCode) Then
                sSQL &= " AND A.PC_CODE=? "
                cmdMaster.Parameters.AddWithValue("ProcCategoryCode1", ProcCategoryCode)
            End If
            If Not IsNothing(strSearchKeywd) And strSearchKeywd <> "" Then
                sSQL &= "AND (UPPER(A.PCC_DESC) LIKE UPPER('%' || ? || '%')) "
                cmdMaster.Parameters.AddWithValue("SearchKeywd1", strSearchKeywd)
            End If
            ' UNION ALL keeps every branch row, including identical ones, so the outer grouping is
            ' what merges them.
            sSQL &= "  Union All "
            sSQL &= "SELECT A.PC_CODE PC_CODE,A.PCC_DESC PCC_DESC,B.MH_CODE,null ipcode,"
            sSQL &= "null ipdesc,null NACC_CODE_DISCip,null CACC_DESC_DISCip,"
            sSQL &= "C.NACC_CODE opcode,C.CACC_DESC opdesc,"
            sSQL &= "D.NACC_CODE opdisccode,D.CACC_DESC opdiscdesc  FROM PROCATEGORY A,OPSURGERYMARK B, ACC_ACCOUNTS C, "
            sSQL &= "ACC_ACCOUNTS D WHERE A.PC_CODE=B.PC_CODE(+) AND "
            sSQL &= "B.NACC_CODE=C.NACC_CODE(+) AND B.DIS_NACC_CODE=D.NACC_CODE(+) AND B.MH_CODE(+)=?   "
            cmdMaster.Parameters.AddWithValue("HospitalCode2", If(HospitalCode, ""))


            If alltype = "" Then
                If bPendingOnly = True Then
                    sSQL &= " AND (C.NACC_CODE IS NULL OR D.NACC_CODE IS NULL) "
                Else
                    sSQL &= " AND (C.NACC_CODE IS NOT NULL OR D.NACC_CODE IS NOT NULL) "
                End If
            End If

            If Not String.IsNullOrEmpty(ProcCategoryCode) Then
                sSQL &= " AND A.PC_CODE=? "
                cmdMaster.Parameters.AddWithValue("ProcCategoryCode2", ProcCategoryCode)
            End If
            If Not IsNothing(strSearchKeywd) And strSearchKeywd <> "" Then
                sSQL &= "AND (UPPER(A.PCC_DESC) LIKE UPPER('%' || ? || '%') )"
                cmdMaster.Parameters.AddWithValue("SearchKeywd2", strSearchKeywd)
            End If
            ' Grouping by both code and description gives one row per category, since each code
            ' carries a single description in both branches.
            sSQL &= " ) Group By  PC_CODE,PCC_DESC"
            sSQL &= " ORDER BY PCC_DESC "

            cmdMaster.CommandText = sSQL
            dtMaster.Clear()

            'Master Data loading
            Using dReader = cmdMaster.ExecuteReader()
                dtMaster.Load(dReader)
            End Using

            cnMaster.Close()

            Return dtMaster

        Catch ex As Exception
            objAppSet.SaveTextToFile("FAInterfaceDAL GetIPMapping:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetIPMapping", ex)
        Finally
            cmdMaster.Dispose()
            cnMaster.Dispose()
        End Try
    End Function
#End Region

#Region " Lab Mapping "
    ''' <summary>
    ''' Returns category and outlet pairs from LABMARK with four account columns each. A category
    ''' with no lab mark for the hospital appears once, with null outlet and account columns.
    ''' </summary>
    Public Function GetLabMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal ProcCategoryCode As String = "", _
                                 Optional ByVal OutletCode As String = "", Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        Dim objAppSet As New AppSettings
        Dim cnMaster As New OleDb.OleDbConnection
        Dim cmdMaster As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        Dim dtMaster As New DataTable

        Try
            cnMaster.ConnectionString = objAppSet.GetConnectionString()
            cnMaster.Open()

            cmdMaster.Connection = cnMaster
            sSQL = " SELECT  E.OU_CODE,E.OUC_DESC,A.PC_CODE PC_CODE,A.PCC_DESC PCC_DESC,B.MH_CODE,C.NACC_CODE NACC_CODE_IP,C.CACC_DESC CACC_DESC_IP, "
            sSQL &= "D.NACC_CODE NACC_CODE_IPDISC,D.CACC_DESC CACC_DESC_IPDISC , "
            sSQL &= "F.NACC_CODE NACC_CODE_OP,F.CACC_DESC CACC_DESC_OP , "
            sSQL &= "G.NACC_CODE NACC_CODE_OPDISC,G.CACC_DESC CACC_DESC_OPDISC  "
            sSQL &= "FROM procategory A,LABMARK B, ACC_ACCOUNTS C, ACC_ACCOUNTS D, OUTLET E,ACC_ACCOUNTS F, ACC_ACCOUNTS G "
            sSQL &= "WHERE A.PC_CODE=B.PC_CODE(+) "
            sSQL &= "AND B.OU_CODE=E.OU_CODE(+) "
            sSQL &= "AND B.ACIP=C.NACC_CODE(+) "
            sSQL &= "AND B.ACIP_DIS=D.NACC_CODE(+) "
            sSQL &= "AND B.ACOP=F.NACC_CODE(+) "
            sSQL &= "AND B.ACOP_DIS=G.NACC_CODE(+) "
            ' Kept inside the outer join, so marks for other hospitals are ignored without
            ' dropping the category.
            sSQL &= "AND B.MH_CODE(+)=? "
            ' Placeholder order is hospital, outlet, category, then the keyword twice. The Add
            ' calls below follow that same order.
            cmdMaster.Parameters.AddWithValue("HospitalCode", If(HospitalCode, ""))

            If Not String.IsNullOrEmpty(OutletCode) Then
                ' With (+), a category that has no mark for this outlet still appears with null
                ' mark columns instead of being removed.
                sSQL &= "AND B.OU_CODE(+)=? "
                cmdMaster.Parameters.AddWithValue("OutletCode", OutletCode)
            End If

            If Not String.IsNullOrEmpty(ProcCategoryCode) Then
                sSQL &= "AND A.PC_CODE=? "
                cmdMaster.Parameters.AddWithValue("ProcCategoryCode", ProcCategoryCode)
            End If

            If alltype = "" Then
                If bPendingOnly = True Then
                    ' Here pending means all four accounts are empty. This differs from
                    ' GetIPMapping, where a single missing account is enough. A category with no
                    ' mark row qualifies, because its B columns are null.
                    sSQL &= "AND B.ACIP IS NULL  AND B.ACOP IS NULL AND B.ACIP_DIS IS NULL  AND B.ACOP_DIS IS NULL "
                Else
                    ' In mapped mode, a row is kept when any one of the four accounts is set.
                    sSQL &= "AND (B.ACIP IS NOT NULL  OR B.ACOP IS NOT NULL OR B.ACIP_DIS IS NOT NULL  OR B.ACOP_DIS IS NOT NULL ) "
                End If
            End If

            If Not IsNothing(strSearchKeywd) And strSearchKeywd <> "" Then
                ' Both the outlet description and the category description must contain the
                ' keyword, because the two tests are joined with AND. The same keyword is
                ' therefore bound twice.
                sSQL &= "AND UPPER(E.OUC_DESC(+)) LIKE UPPER('%' || ? || '%') "
                cmdMaster.Parameters.AddWithValue("SearchKeywd1", strSearchKeywd)
                sSQL &= "AND UPPER(A.PCC_DESC(+)) LIKE UPPER('%' || ? || '%') "
                cmdMaster.Parameters.AddWithValue("SearchKeywd2", strSearchKeywd)
            End If
            ' Sorting by outlet first groups each outlet's categories together, and each group is
            ' ordered by category description.
            sSQL &= "ORDER BY E.OUC_DESC,A.PCC_DESC "

            cmdMaster.CommandText = sSQL
            dtMaster.Clear()

            'Master Data loading
            Using dReader = cmdMaster.ExecuteReader()
                dtMaster.Load(dReader)
            End Using

            cnMaster.Close()

            Return dtMaster

        Catch ex As Exception
            objAppSet.SaveTextToFile("FAInterfaceDAL GetLabMapping:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetLabMapping", ex)
        Finally
            cmdMaster.Dispose()
            cnMaster.Dispose()
        End Try
    End Function

#End Region

#Region "Sale And Tax Marking"

    ''' <summary>
    ''' Lists every medicine category along with its Storemark sale and return accounts for the
    ''' given store and hospital. A category that has no mark returns null in those columns.
    ''' </summary>
    Public Function GetSaleAndTaxMarking(ByVal HospitalCode As String, ByVal StoreCode As String) As DataTable

        Dim objAppSet As New AppSettings
        Dim cnMaster As New OleDb.OleDbConnection
        Dim cmdMaster As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        Dim dtMaster As New DataTable

        Try
            cnMaster.ConnectionString = objAppSet.GetConnectionString()
            cnMaster.Open()

            cmdMaster.Connection = cnMaster

            sSQL = " SELECT  St_Code ,St_Name,MEDCATEGORY.MC_CODE, "
            ' Each scalar subquery looks up the account description for its code. It yields null
            ' when the code is null or has no match in Acc_Accounts.
            sSQL &= "St_Acc,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=St_Acc )St_Acc_Desc, "
            sSQL &= "Stn_Retac,(Select Cacc_Desc from Acc_Accounts where Nacc_Code=Stn_Retac)Stn_retac_desc ,MEDCATEGORY.MCC_DESC "
            ' Both the store and hospital tests carry (+), so they act as join conditions and do
            ' not remove unmarked categories. The store parameter is added first because its
            ' placeholder comes first.
            sSQL &= "From Storemark,Medcategory where Storemark.st_code(+)=?  "
            cmdMaster.Parameters.AddWithValue("StoreCode", If(StoreCode, ""))
            sSQL &= " and Storemark.Mc_Code(+) = Medcategory.Mc_Code "
            sSQL &= "and Storemark.mh_code(+) =? "
            cmdMaster.Parameters.AddWithValue("HospitalCode", If(HospitalCode, ""))

            ' This query has no ORDER BY, so rows come back in whatever order the database returns
            ' them.
            cmdMaster.CommandText = sSQL

            'Master Data loading
            Using dReader = cmdMaster.ExecuteReader()
                dtMaster.Load(dReader)
            End Using

            cnMaster.Close()

            Return dtMaster

        Catch ex As Exception
            objAppSet.SaveTextToFile("FAInterfaceDAL GetSaleAndTaxMarking:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetSaleAndTaxMarking", ex)
        Finally
            cmdMaster.Dispose()
            cnMaster.Dispose()
        End Try

    End Function

#End Region

#Region " Iteam Marking "

    ''' <summary>
    ''' Lists every medicine category with its Pharmacymask accounts for sales, sales discount,
    ''' sales return and return discount, each paired with its description, plus the mark's Usercode
    ''' and Ed_Date.
    ''' </summary>
    Public Function GetIteamMarking(ByVal HospitalCode As String, ByVal StoreCode As String) As DataTable

        Dim objAppSet As New AppSettings
        Dim cnMaster As New OleDb.OleDbConnection
        Dim cmdMaster As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        Dim dtMaster As New DataTable

        Try
            cnMaster.ConnectionString = objAppSet.GetConnectionString()
            cnMaster.Open()

            cmdMaster.Connection = cnMaster

            sSQL = " SELECT  Pharmacymask.Mc_Code,Mcc_Desc,St_Code,Mh_Code, "
            sSQL &= "Nacc_Codesales,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codesales)Nacc_Descsale, "
            sSQL &= "Nacc_Codesalesdis,(select Cacc_Desc from Acc_Accounts where Nacc_Code=Nacc_Codesalesdis)nacc_descsaledis, "
            sSQL &= "Nacc_Codesalesret,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codesalesret)Nacc_Descsaleret, "
            sSQL &= "Nacc_Codesalesretdis,(select Cacc_Desc from Acc_Accounts where Nacc_Code=Nacc_Codesalesretdis)nacc_descsaleretdis, "
            ' The store placeholder appears before the hospital placeholder, so the store
            ' parameter must be added first.
            sSQL &= "Usercode,Ed_Date From Pharmacymask,Medcategory where st_code(+)=? AND Pharmacymask.Mc_Code(+)=Medcategory.Mc_Code  "
            cmdMaster.Parameters.AddWithValue("StoreCode", If(StoreCode, ""))
            ' ORDER BY is appended in the same fragment as the last filter, so nothing can be
            ' inserted between them without splitting the string.
            sSQL &= "and mh_code(+)=? order by Mcc_Desc "
            cmdMaster.Parameters.AddWithValue("HospitalCode", If(HospitalCode, ""))

            cmdMaster.CommandText = sSQL

            'Master Data loading
            Using dReader = cmdMaster.ExecuteReader()
                dtMaster.Load(dReader)
            End Using

            cnMaster.Close()

            Return dtMaster

        Catch ex As Exception
            objAppSet.SaveTextToFile("FAInterfaceDAL GetIteamMarking:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetIteamMarking", ex)
        Finally
            cmdMaster.Dispose()
            cnMaster.Dispose()
        End Try

    End Function

#End Region

#Region " Tax Marking "

    ''' <summary>
    ''' Lists every row in tax with the store's mapped accounts from storetaxmark for the hospital.
    ''' Each account code is paired with its description from Acc_Accounts through a scalar
    ''' subquery.
    ''' </summary>
    Public Function GetTaxMarking(ByVal HospitalCode As String, ByVal StoreCode As String) As DataTable

        Dim objAppSet As New AppSettings
        Dim cnMaster As New OleDb.OleDbConnection
        Dim cmdMaster As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        Dim dtMaster As New DataTable

        Try
            cnMaster.ConnectionString = objAppSet.GetConnectionString()
            cnMaster.Open()

            cmdMaster.Connection = cnMaster

            ' Purper is Txn_Mrpper unless that value is null or zero, in which case it falls back
            ' to Txn_Purper. For example, Mrpper null and Purper 5 give 5, while Mrpper 12 gives
            ' 12.
            sSQL = " SELECT tax.TX_CODE,TXC_DESC,Decode(Nvl(Txn_Mrpper,0),0,Txn_Purper,Txn_Mrpper) Purper, "
            sSQL &= " Nacc_Codepurchase ,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codepurchase )Purchase_Desc, "
            sSQL &= " NACC_CODEPURCHASECESS,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=NACC_CODEPURCHASECESS )PURCHASECESS_Desc, "
            sSQL &= " NACC_CODE,storetaxmark.st_code,storetaxmark.tx_code,PSC_DESC, "
            sSQL &= " Storetaxmark.Nacc_Codepurchasecgst,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codepurchasecgst)Purchasecgst_Desc, "
            sSQL &= " Storetaxmark.Nacc_Codepurchasesgst,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codepurchasesgst)purchasesgst_Desc, "
            sSQL &= " storetaxmark.NACC_CODEPURCHASEIGST ,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=NACC_CODEPURCHASEIGST)PURCHASEIGST_Desc, "
            sSQL &= " Storetaxmark.Mh_Code,Nacc_Codepurchaseret,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codepurchaseret)Return_Desc,  "
            sSQL &= " Nacc_Codepurchaseretcess ,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codepurchaseretcess)ReturnCess_Desc, "
            sSQL &= " Nacc_Codepurchaseretcgst ,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codepurchaseretcgst)Returncgst_Desc, "
            sSQL &= " Nacc_Codepurchaseretsgst,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codepurchaseretsgst)Returnsgst_Desc, "
            sSQL &= " NACC_CODEPURCHASERETIGST,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=NACC_CODEPURCHASERETIGST)ReturnIgst_Desc "
            ' Tax drives the query, so a tax with no storetaxmark row for this store and hospital
            ' still appears with null mark columns. pstparam is attached by store code through its
            ' own outer join.
            sSQL &= " From storetaxmark,tax,pstparam where pstparam.st_code(+) = storetaxmark.st_code And Storetaxmark.Tx_Code(+) = Tax.Tx_Code "
            sSQL &= " and Storetaxmark.St_Code(+) =? "
            ' The store parameter is added before the hospital parameter, matching placeholder
            ' order.
            cmdMaster.Parameters.AddWithValue("StoreCode", If(StoreCode, ""))
            sSQL &= " and Storetaxmark.Mh_Code(+) =? "
            cmdMaster.Parameters.AddWithValue("HospitalCode", If(HospitalCode, ""))
            sSQL &= " ORDER BY TXC_DESC "

            cmdMaster.CommandText = sSQL

            'Master Data loading
            Using dReader = cmdMaster.ExecuteReader()
                dtMaster.Load(dReader)
            End Using

            cnMaster.Close()

            Return dtMaster

        Catch ex As Exception
            objAppSet.SaveTextToFile("FAInterfaceDAL GetTaxMarking:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetTaxMarking", ex)
        Finally
            cmdMaster.Dispose()
            cnMaster.Dispose()
        End Try

    End Function

#End Region

#Region " Sales Marking "

    ''' <summary>
    ''' Returns the SalesTaxMark account codes for the store and hospital, joined to tax for
    ''' TXC_DESC. Most codes are paired with their account description.
    ''' </summary>
    Public Function GetSalesMarking(ByVal HospitalCode As String, ByVal StoreCode As String) As DataTable

        Dim objAppSet As New AppSettings
        Dim cnMaster As New OleDb.OleDbConnection
        Dim cmdMaster As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        Dim dtMaster As New DataTable

        Try
            cnMaster.ConnectionString = objAppSet.GetConnectionString()
            cnMaster.Open()

            cmdMaster.Connection = cnMaster

            sSQL = " SELECT SalesTaxMark.tx_code,TXC_DESC,Nacc_Codesalestax, "
            ' Each subquery yields the description for one account code, or null when the code is
            ' null or has no match.
            sSQL &= " Salestaxmark.Nacc_Codesalescgst,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codesalescgst)Nacc_Salecgst, "
            sSQL &= " SalesTaxMark.NACC_CODESALESSGST,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=NACC_CODESALESSGST)Nacc_salesgst, "
            sSQL &= " Salestaxmark.Nacc_Codesalescess,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Salestaxmark.Nacc_Codesalescess)Nacc_Salecess, "
            sSQL &= " Salestaxmark.Nacc_Codesales,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Salestaxmark.Nacc_Codesales)Nacc_Sales, "
            sSQL &= " Nacc_Codesalesdis,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codesalesdis)Nacc_Salesdis, "
            sSQL &= " Salestaxmark.Nacc_Codesalesret,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codesalesret)Nacc_Salesret, "
            sSQL &= " SalesTaxMark.NACC_CODESALESRETCESS,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=NACC_CODESALESRETCESS)Nacc_salesretcess,  "
            sSQL &= " Salestaxmark.Nacc_Codesalesrettax, "
            sSQL &= " Salestaxmark.Nacc_Codesalesretdis,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codesalesretdis)Nacc_Salesretdis, "
            sSQL &= " Salestaxmark.Nacc_Codesalesretcgst,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=Nacc_Codesalesretcgst)Nacc_Salesretcgst, "
            sSQL &= " SalesTaxMark.NACC_CODESALESRETSGST,(Select Cacc_Desc From Acc_Accounts Where Nacc_Code=NACC_CODESALESRETSGST)Nacc_salesretsgst, "
            sSQL &= " SalesTaxMark.st_code,SalesTaxMark.usercode,SalesTaxMark.mh_code "
            sSQL &= " From SalesTaxMark,tax where Salestaxmark.Tx_Code(+)=Tax.Tx_Code "
            ' Unlike the other store queries, the store and hospital tests here have no (+). As a
            ' result, only taxes that already have a SalesTaxMark row for both codes are returned.
            sSQL &= " and St_Code =? "
            ' Parameters are added as store first, then hospital, in placeholder order.
            cmdMaster.Parameters.AddWithValue("StoreCode", If(StoreCode, ""))
            sSQL &= " and Mh_Code =? "
            cmdMaster.Parameters.AddWithValue("HospitalCode", If(HospitalCode, ""))
            sSQL &= " ORDER BY TXC_DESC "

            cmdMaster.CommandText = sSQL

            'Master Data loading
            Using dReader = cmdMaster.ExecuteReader()
                dtMaster.Load(dReader)
            End Using

            cnMaster.Close()

            Return dtMaster

        Catch ex As Exception
            objAppSet.SaveTextToFile("FAInterfaceDAL GetSalesMarking:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetTaxMarking", ex)
        Finally
            cmdMaster.Dispose()
            cnMaster.Dispose()
        End Try

    End Function

#End Region

#Region " Supplier Mapping "

    ''' <summary>
    ''' Returns suppliers with status 'Y', together with the account mapped to each in suppliermark
    ''' for the hospital, plus that account's description.
    ''' </summary>
    Public Function GetSupplierMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        Dim objAppSet As New AppSettings
        Dim cnMaster As New OleDb.OleDbConnection
        Dim cmdMaster As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        Dim dtMaster As New DataTable

        Try
            cnMaster.ConnectionString = objAppSet.GetConnectionString
            cnMaster.Open()

            cmdMaster.Connection = cnMaster

            sSQL = "SELECT A.su_code, "
            sSQL &= "  A.suc_name, "
            sSQL &= "  B.cacc_desc, "
            sSQL &= "  C.nacc_code "
            sSQL &= "FROM supplier A, "
            sSQL &= "  acc_accounts B, "
            sSQL &= "  suppliermark C "
            sSQL &= "WHERE A.su_code = C.su_code(+) "
            sSQL &= "AND C.nacc_code = B.nacc_code(+) "
            ' Keeping the hospital test inside the outer join means suppliers without a mark for
            ' this hospital still appear, with null nacc_code.
            sSQL &= "AND C.mh_code (+)  = ?"
            cmdMaster.Parameters.AddWithValue("HospitalCode", If(HospitalCode, ""))

            If alltype = "" Then
                If bPendingOnly = True Then
                    ' Pending suppliers are those with no account for this hospital.
                    sSQL &= " and C.nacc_code is null "
                Else
                    sSQL &= " and C.nacc_code is not null "
                End If
            End If

            If Not IsNothing(strSearchKeywd) And strSearchKeywd <> "" Then
                sSQL &= "AND UPPER(A.suc_name) LIKE UPPER('%' || ? || '%') "
                cmdMaster.Parameters.AddWithValue("SearchKeywd", strSearchKeywd)
            End If
            ' The status filter applies in every mode, including when alltype skips the pending
            ' filter.
            sSQL &= " and A.SUC_STATUS = 'Y' "
            sSQL &= "ORDER BY A.suc_name "

            cmdMaster.CommandText = sSQL

            'Master Data loading
            Using dReader = cmdMaster.ExecuteReader()
                dtMaster.Load(dReader)
            End Using

            cnMaster.Close()

            Return dtMaster

        Catch ex As Exception
            objAppSet.SaveTextToFile("FAInterfaceDAL GetSupplierMapping:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetSupplierMapping", ex)
        Finally
            cmdMaster.Dispose()
            cnMaster.Dispose()
        End Try
    End Function

#End Region

#Region " User Mapping "

    ''' <summary>
    ''' Returns every user together with the account mapped in USERACCMARK for the hospital and that
    ''' account's description. Unmapped users come back with null account columns.
    ''' </summary>
    Public Function GetUserMapping(ByVal HospitalCode As String, ByVal bPendingOnly As Boolean, Optional ByVal alltype As String = "", Optional ByVal strSearchKeywd As String = Nothing) As DataTable
        Dim objAppSet As New AppSettings
        Dim cnMaster As New OleDb.OleDbConnection
        Dim cmdMaster As New OleDb.OleDbCommand
        Dim sSQL As String = ""
        Dim dtMaster As New DataTable

        Try
            cnMaster.ConnectionString = objAppSet.GetConnectionString
            cnMaster.Open()

            cmdMaster.Connection = cnMaster

            sSQL = "SELECT A.US_CODE, "
            sSQL &= "  A.USC_NAME, "
            sSQL &= "  B.CACC_DESC, "
            sSQL &= "  C.NACC_CODE "
            sSQL &= "FROM USERS A, "
            sSQL &= "  ACC_ACCOUNTS B, "
            sSQL &= "  USERACCMARK C "
            sSQL &= "WHERE A.US_CODE = C.US_CODE(+) "
            sSQL &= "AND C.NACC_CODE = B.NACC_CODE(+) "
            ' The (+) keeps the hospital test inside the outer join, so a user marked only for
            ' another hospital still appears as unmapped.
            sSQL &= "AND C.MH_CODE(+)   = ? "
            cmdMaster.Parameters.AddWithValue("HospitalCode", If(HospitalCode, ""))

            If alltype = "" Then
                If bPendingOnly = True Then
                    ' Pending users are those with no account for this hospital, which includes
                    ' users with no USERACCMARK row.
                    sSQL &= " and C.NACC_CODE is null "
                Else
                    sSQL &= " and C.NACC_CODE is not null "
                End If
            End If

            If Not IsNothing(strSearchKeywd) And strSearchKeywd <> "" Then
                ' The search is a case-insensitive contains match on the user name. Its parameter
                ' follows the hospital parameter, matching placeholder order.
                sSQL &= "AND UPPER(A.USC_NAME) LIKE UPPER('%' || ? || '%') "
                cmdMaster.Parameters.AddWithValue("SearchKeywd", strSearchKeywd)
            End If
            sSQL &= "order by A.USC_NAME "

            cmdMaster.CommandText = sSQL

            'Master Data loading
            Using dReader = cmdMaster.ExecuteReader()
                dtMaster.Load(dReader)
            End Using

            cnMaster.Close()

            Return dtMaster

        Catch ex As Exception
            objAppSet.SaveTextToFile("FAInterfaceDAL GetUserMapping:" & ex.Message, Nothing, "", "")
            Throw New Exception("Failed on GetUserMapping", ex)
        Finally
            cmdMaster.Dispose()
            cnMaster.Dispose()
        End Try
    End Function

#End Region


End Class
