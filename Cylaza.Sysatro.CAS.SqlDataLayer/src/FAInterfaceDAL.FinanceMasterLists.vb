' Reads finance master lists (companies, branches, and a branch's active account heads, cost
' centres and books) from the finance database through OLE DB. Each method opens its own
' connection from AppSettings, runs one query, loads all its rows into a new DataTable, and
' disposes the command and connection in Finally. The three branch-scoped methods number rows with
' row_number() ordered by description and keep one page of them through an outer select. On any
' exception the method logs through AppSettings.SaveTextToFile and, having no Return in Catch,
' ends with Nothing as its result, so callers must check for Nothing.
Imports Cylaza.Sysatro.CAS.CoreComponent
Imports System.Data.sqlclient
Imports Cylaza.Sysatro.CAS.CoreComponent.FASearchEntity
Imports Cylaza.Sysatro.CAS.CoreComponent.FAEntity

Partial Public Class FAInterfaceDAL

#Region "Compnay/Branch/AccountHeads/CostCentres/Books/ApprovalHead Functions"


    ''' <summary>
    ''' Returns every ACC_COMPANY row ordered by company name, with no filter or paging.
    ''' </summary>
    Public Function GetAllCompanies() As DataTable

        Dim AppSetting As New AppSettings
        Dim cmdToExecute As OleDb.OleDbCommand
        Dim connFinanceDB As New OleDb.OleDbConnection
        Dim sqlQuery As String
        Dim dTable As New DataTable

        cmdToExecute = New OleDb.OleDbCommand
        sqlQuery = ""

        Try

            ' The connection string is fetched on every call and the connection must be open
            ' before ExecuteReader runs.
            connFinanceDB.ConnectionString = AppSetting.GetConnectionStringFinance()
            connFinanceDB.Open()

            cmdToExecute.Connection = connFinanceDB
            sqlQuery = " SELECT NCOMP_CODE, CCOMP_SHNAME, CCOMP_NAME, CCOMP_ADD1, CCOMP_ADD2, CCOMP_ADD3 " & _
                        "FROM ACC_COMPANY order by CCOMP_NAME "

            cmdToExecute.CommandText = sqlQuery

            ' Load consumes the whole reader, and the Using block closes the reader before the
            ' connection is closed below.
            Using FAReader As OleDb.OleDbDataReader = cmdToExecute.ExecuteReader
                dTable.Load(FAReader)
            End Using

            ' Finally still runs after this Return, so Dispose follows Close on the success path
            ' too.
            connFinanceDB.Close()
            Return dTable

        Catch ex As Exception

            ' The log text holds the class name, method name, exception message and the current
            ' web request's raw URL, so it relies on HttpContext.Current being set.
            AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmdToExecute.Dispose()
            connFinanceDB.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns every ACC_BRANCH row ordered by branch name, including the NPRIMARY column, with no
    ''' filter or paging.
    ''' </summary>
    Public Function GetAllBranches() As DataTable

        Dim AppSetting As New AppSettings
        Dim cmdToExecute As OleDb.OleDbCommand
        Dim connFinanceDB As New OleDb.OleDbConnection
        Dim sqlQuery As String
        Dim dTable As New DataTable

        cmdToExecute = New OleDb.OleDbCommand
        sqlQuery = ""

        Try

            connFinanceDB.ConnectionString = AppSetting.GetConnectionStringFinance()
            connFinanceDB.Open()

            cmdToExecute.Connection = connFinanceDB
            sqlQuery = " SELECT NBR_CODE, CBR_SHNAME, CBR_NAME, CBR_ADD1, CBR_ADD2, CBR_ADD3, CBR_PHONE, NPRIMARY FROM ACC_BRANCH order by CBR_NAME "

            cmdToExecute.CommandText = sqlQuery

            Using FAReader As OleDb.OleDbDataReader = cmdToExecute.ExecuteReader
                dTable.Load(FAReader)
            End Using

            connFinanceDB.Close()
            Return dTable

        Catch ex As Exception

            AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmdToExecute.Dispose()
            connFinanceDB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one page of the branch's active account heads; PageNumber is 1-based and Count is
    ''' the page size.
    ''' </summary>
    Public Function GetAllAccountHeads(ByVal BranchCode As Integer, Optional Count As Integer = 50, Optional ByVal PageNumber As Integer = 1) As DataTable

        Dim AppSetting As New AppSettings
        Dim cmdToExecute As OleDb.OleDbCommand
        Dim connFinanceDB As New OleDb.OleDbConnection
        Dim sqlQuery As String
        Dim dTable As New DataTable

        cmdToExecute = New OleDb.OleDbCommand
        sqlQuery = ""

        Try

            connFinanceDB.ConnectionString = AppSetting.GetConnectionStringFinance()
            connFinanceDB.Open()

            cmdToExecute.Connection = connFinanceDB
            ' Converts the page to 0-based so the window below starts at row 1 for the first page.
            ' With Count 50 and PageNumber 3 this gives 2, so rows 101 to 150 are kept. PageNumber
            ' 0 gives rows -49 to 0, and Count 0 gives rows 1 to 0, both of which return an empty
            ' table.
            PageNumber = PageNumber - 1
            sqlQuery = " Select * from ( "
            ' Row numbers are assigned after the WHERE filter, so only active accounts of this
            ' branch are counted. nvl turns null flag columns into 0 in the result.
            sqlQuery = sqlQuery & "SELECT row_number() over( order by CACC_DESC ) RowNumber,NACC_CODE, NBR_CODE, CACC_DESC, NSCH_CODE, CACC_TYPE, nvl(NACC_CCNT_REQD,0) NACC_CCNT_REQD, nvl(NACC_ACTIVE,0) NACC_ACTIVE, CACC_NAME, "
            ' BranchCode is an Integer, so it is concatenated into the SQL as plain digits.
            sqlQuery = sqlQuery & " NBUDGET_GROUP, nvl(NBLACKLISTED,0) NBLACKLISTED FROM ACC_ACCOUNTS WHERE NBR_CODE=" & BranchCode & " and NACC_ACTIVE=1"
            sqlQuery = sqlQuery & " order by  CACC_DESC "

            ' The window is applied in an outer query because the RowNumber alias cannot be
            ' referenced in the WHERE clause of the select that defines it.
            sqlQuery = sqlQuery & ") where  RowNumber between " & ((PageNumber * Count) + 1) & "   and " & ((PageNumber * Count) + Count)

            cmdToExecute.CommandText = sqlQuery

            Using FAReader As OleDb.OleDbDataReader = cmdToExecute.ExecuteReader
                dTable.Load(FAReader)
            End Using

            connFinanceDB.Close()
            Return dTable

        Catch ex As Exception

            AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmdToExecute.Dispose()
            connFinanceDB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same paging scheme as GetAllAccountHeads over the branch's active cost centres, numbered in
    ''' CCCNTR_DESC order. For example, Count 20 with PageNumber 2 keeps rows 21 to 40.
    ''' </summary>
    Public Function GetAllCostCentres(ByVal BranchCode As Integer, Optional Count As Integer = 50, Optional ByVal PageNumber As Integer = 1) As DataTable

        Dim AppSetting As New AppSettings
        Dim cmdToExecute As OleDb.OleDbCommand
        Dim connFinanceDB As New OleDb.OleDbConnection
        Dim sqlQuery As String
        Dim dTable As New DataTable

        cmdToExecute = New OleDb.OleDbCommand
        sqlQuery = ""

        Try

            connFinanceDB.ConnectionString = AppSetting.GetConnectionStringFinance()
            connFinanceDB.Open()

            cmdToExecute.Connection = connFinanceDB
            PageNumber = PageNumber - 1
            sqlQuery = " Select * from ( "
            ' NCCNTR_ACTIVE is read through nvl, although the filter below already keeps only rows
            ' where it equals 1.
            sqlQuery = sqlQuery & "select row_number() over( order by CCCNTR_DESC ) RowNumber, NCCNTR_CODE, NBR_CODE, CCCNTR_SHDESC, CCCNTR_DESC, NCCAT_CODE, nvl(NCCNTR_ACTIVE,0) NCCNTR_ACTIVE "
            sqlQuery = sqlQuery & " from acc_cost_centre where nbr_code=" & BranchCode & " and NCCNTR_ACTIVE=1 "
            sqlQuery = sqlQuery & " order by CCCNTR_DESC "

            ' Built from the 0-based page value set above; a page past the last row yields an
            ' empty table rather than an error.
            sqlQuery = sqlQuery & ") where  RowNumber between " & ((PageNumber * Count) + 1) & "   and " & ((PageNumber * Count) + Count)
            cmdToExecute.CommandText = sqlQuery

            Using FAReader As OleDb.OleDbDataReader = cmdToExecute.ExecuteReader
                dTable.Load(FAReader)
            End Using

            connFinanceDB.Close()
            Return dTable

        Catch ex As Exception

            AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmdToExecute.Dispose()
            connFinanceDB.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same paging scheme over the branch's active books, numbered in CBOOK_DESC order, and each
    ''' row carries its NACC_CODE account code.
    ''' </summary>
    Public Function GetAllBooks(ByVal BranchCode As Integer, Optional Count As Integer = 50, Optional ByVal PageNumber As Integer = 1) As DataTable

        Dim AppSetting As New AppSettings
        Dim cmdToExecute As OleDb.OleDbCommand
        Dim connFinanceDB As New OleDb.OleDbConnection
        Dim sqlQuery As String
        Dim dTable As New DataTable

        cmdToExecute = New OleDb.OleDbCommand
        sqlQuery = ""

        Try

            connFinanceDB.ConnectionString = AppSetting.GetConnectionStringFinance()
            connFinanceDB.Open()

            cmdToExecute.Connection = connFinanceDB
            PageNumber = PageNumber - 1
            sqlQuery = " Select * from ( "
            sqlQuery = sqlQuery & "Select  row_number() over( order by CBOOK_DESC ) RowNumber, NBOOK_CODE, NBR_CODE, CBOOK_TYPE, CBOOK_DESC, CBOOK_SHDESC, NACC_CODE,nvl(NBOOK_ACTIVE,0) NBOOK_ACTIVE  "
            sqlQuery = sqlQuery & " from acc_books   where nbr_code=" & BranchCode & " and NBOOK_ACTIVE=1 "
            sqlQuery = sqlQuery & " order by CBOOK_DESC "

            ' With the defaults (Count 50, PageNumber 1) this keeps rows 1 to 50.
            sqlQuery = sqlQuery & ") where  RowNumber between " & ((PageNumber * Count) + 1) & "   and " & ((PageNumber * Count) + Count)

            cmdToExecute.CommandText = sqlQuery

            Using FAReader As OleDb.OleDbDataReader = cmdToExecute.ExecuteReader
                dTable.Load(FAReader)
            End Using

            connFinanceDB.Close()
            Return dTable

        Catch ex As Exception

            AppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmdToExecute.Dispose()
            connFinanceDB.Dispose()
        End Try

    End Function


#End Region


End Class
