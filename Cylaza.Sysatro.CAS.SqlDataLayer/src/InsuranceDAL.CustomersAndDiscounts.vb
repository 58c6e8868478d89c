' Reads lookup and customer rows from an Oracle database through OleDb and returns them as
' DataTables or single strings, and also produces receipt numbers and financial-year labels. Every
' method follows one pattern: a new AppSettings supplies the connection string, a new connection
' and command run a single query, and a Finally block disposes both. Queries use positional ?
' placeholders, so values bind in the order they are added, not by name. On any exception a method
' logs through AppSettings.SaveTextToFile and returns Nothing instead of throwing, so callers must
' test for Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class InsuranceDAL


#Region "Other Receipt"

    ''' <summary>
    ''' Returns the code and payment-type text of every active row whose BPC_TRANSTYPE is 'B'. With
    ''' no ORDER BY, rows come back in whatever order the database returns them.
    ''' </summary>
    Public Function Getbankpayment() As DataTable
        Dim _appset As AppSettings = New AppSettings()
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSql = " SELECT BP_CODE,BPC_PAYTYPES "
            sSql += "  FROM BANKPAYMENTTYPES "
            sSql += " WHERE BPC_STATUS = 'Y' and BPC_TRANSTYPE='B' "
            cmd.CommandText = sSql
            ' Load reads the reader to the end, and Using closes the reader before the connection
            ' is closed on the next lines.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            ' The log entry holds the class and method name, the exception message and the raw URL
            ' of the current web request. The method then returns Nothing rather than an empty
            ' table.
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the code of the active bank payment type whose BPC_TRANSTYPE is 'D' and returns it
    ''' as a string.
    ''' </summary>
    Public Function GetbankpaymentCredit_DD() As String
        Dim _appset As AppSettings = New AppSettings()
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim str As String = ""
        Dim Result As String
        Dim sSql As String = ""
        Try
            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSql = " SELECT BP_CODE "
            sSql += "  FROM BANKPAYMENTTYPES "
            sSql += " WHERE BPC_STATUS = 'Y' and BPC_TRANSTYPE='D' "
            cmd.CommandText = sSql
            ' ExecuteScalar yields only the first column of the first row. If several active 'D'
            ' rows exist, which one comes first is not fixed, because the query has no ORDER BY.
            str = CStr(cmd.ExecuteScalar)
            con.Close()

            Result = str
            Return Result
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region
#Region " Load Discount Authority rule"
    ''' <summary>
    ''' Returns active discount authorities sorted by description. A non-empty sWord narrows them to
    ''' descriptions that contain it, ignoring case.
    ''' </summary>
    Public Function LoadDiscountAuthority(Optional sWord As String = "") As DataTable
        Dim _appset As AppSettings = New AppSettings()
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sSql = "   SELECT DISCOUNTAUTHORITY.DA_CODE, "
            sSql &= "         DISCOUNTAUTHORITY.DAC_DESC, "
            sSql &= "         DISCOUNTAUTHORITY.DAC_ALIAS "
            sSql &= "    FROM DISCOUNTAUTHORITY "
            sSql &= "   WHERE DISCOUNTAUTHORITY.DAC_STATUS = 'Y' "

            ' A whitespace-only sWord passes this check but trims to an empty string. Oracle
            ' treats that as NULL, so the pattern becomes '%%' and matches every non-null
            ' description.
            If sWord.Length > 0 Then
                ' The column is upper-cased here and the value is upper-cased on the next line,
                ' which makes the match case-insensitive. For example, "cash" finds "Cash
                ' Discount" because "CASH DISCOUNT" contains "CASH".
                sSql &= "  AND Upper(DAC_DESC)  LIKE '%' || ? || '%' "
                cmd.Parameters.AddWithValue("?", sWord.Trim.ToUpper)
            End If
            sSql &= "ORDER BY DISCOUNTAUTHORITY.DAC_DESC ASC "

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            con.Close()
            Return dt
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region
#Region " Load Discount Category rule"
    ''' <summary>
    ''' Works the same way as LoadDiscountAuthority, but against DISCOUNTCATEGORY. sFilterConditions
    ''' is a text fragment matched inside DCC_DESC, not a SQL condition.
    ''' </summary>
    Public Function LoadDiscountCategory(Optional sFilterConditions As String = "") As DataTable
        Dim _appset As AppSettings = New AppSettings()
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con

            sSql = "   SELECT DISCOUNTCATEGORY.DC_CODE, "
            sSql &= "         DISCOUNTCATEGORY.DCC_DESC, "
            sSql &= "         DISCOUNTCATEGORY.DCC_ALIAS "
            sSql &= "    FROM DISCOUNTCATEGORY "
            sSql &= "   WHERE DISCOUNTCATEGORY.DCC_STATUS = 'Y' "

            If sFilterConditions.Length > 0 Then
                sSql &= "  AND Upper(DCC_DESC)  LIKE '%' || ? || '%' "
                cmd.Parameters.AddWithValue("?", sFilterConditions.Trim.ToUpper)
            End If
            sSql &= " ORDER BY DISCOUNTCATEGORY.DCC_DESC ASC "

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            con.Close()
            Return dt
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region

#Region " Get Insurance Customer "
    ''' <summary>
    ''' Returns active customers whose names contain sFilterConditions, ignoring case, sorted by
    ''' name. The Session flag decides whether only customers linked to HOCode through
    ''' CUSTOMER_MULTI are included. CustType can further restrict CUC_INSURANCE to 'H' or 'N'.
    ''' </summary>
    Public Function GetCustomer(Optional ByVal sFilterConditions As String = "", Optional HOCode As String = "", Optional CustType As String = "") As DataTable
        Dim _appset As AppSettings = New AppSettings()
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' Any Session value other than "Y", including a missing one, takes the single-table
            ' branch. That branch ignores HOCode.
            Select Case System.Web.HttpContext.Current.Session("CentralHospital")
                Case "Y"
                    sSql = "   SELECT CUSTOMER.CU_CODE, "
                    sSql &= "         initcap(CUSTOMER.CUC_NAME) CUC_NAME, "
                    sSql &= "         CUSTOMER.CUC_ALIAS, "
                    sSql &= "         NVL (CUSTOMER.CUC_INSURANCE, 'N') CUC_INSURANCE, "
                    sSql &= "         initcap(CUSTOMER.CUC_ALIAS) CUC_ALIAS, "
                    sSql &= "         NVL(CUC_BLACKLISTED,'N') CUC_BLACKLISTED ,"
                    sSql &= "       NVL(CUSTOMER.CUN_TDSPER,0) CUN_TDSPER  "
                    sSql &= "    FROM CUSTOMER, CUSTOMER_MULTI "
                    sSql &= "   WHERE     (CUSTOMER.CU_CODE = CUSTOMER_MULTI.CU_CODE) "
                    sSql &= "         AND (CUSTOMER_MULTI.MH_CODE = ?) "
                    ' HOCode must be added before the name filter because its placeholder comes
                    ' first in the SQL text. If(HOCode, "") binds an empty string when Nothing is
                    ' passed.
                    cmd.Parameters.AddWithValue("?", If(HOCode, ""))
                    sSql &= "         AND (CUSTOMER_MULTI.CUC_STATUS = 'Y') "
                    sSql &= "         AND (CUSTOMER.CUC_STATUS = 'Y') "
                    ' The name filter is always applied in both branches. An empty filter makes
                    ' the pattern '%%', which lists every active customer with a non-null name.
                    sSql &= "  AND Upper(CUC_NAME)  LIKE '%' || ? || '%' "
                    cmd.Parameters.AddWithValue("?", sFilterConditions.Trim.ToUpper)

                Case Else
                    sSql = "   SELECT CUSTOMER.CU_CODE, "
                    sSql &= "         initcap(CUSTOMER.CUC_NAME) CUC_NAME, "
                    sSql &= "         initcap(CUSTOMER.CUC_ALIAS) CUC_ALIAS, "
                    sSql &= "         NVL (CUSTOMER.CUC_INSURANCE, 'N') CUC_INSURANCE, "
                    sSql &= "         CUC_STATUS, "
                    ' An empty literal stands in for the blacklist flag so both branches return
                    ' the same column names. Callers can then read CUC_BLACKLISTED without
                    ' checking which branch ran.
                    sSql &= "        '' CUC_BLACKLISTED ,"
                    sSql &= "       NVL(CUSTOMER.CUN_TDSPER,0) CUN_TDSPER  "
                    sSql &= "    FROM CUSTOMER "
                    sSql &= "   WHERE     "
                    sSql &= "          "
                    sSql &= "          "
                    sSql &= "          (CUSTOMER.CUC_STATUS = 'Y') "
                    sSql &= "  AND Upper(CUC_NAME)  LIKE '%' || ? || '%' "
                    cmd.Parameters.AddWithValue("?", sFilterConditions.Trim.ToUpper)
            End Select
            ' Only "H" and "N" add a condition, and any other value leaves the insurance flag
            ' unfiltered. The appended AND relies on both branches ending with a complete
            ' condition followed by a space.
            If CustType = "H" Then
                sSql &= "AND CUC_INSURANCE='H' "
            End If
            If CustType = "N" Then
                sSql &= "AND CUC_INSURANCE='N' "
            End If
            sSql &= "ORDER BY CUSTOMER.CUC_NAME ASC "
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetches one customer by exact CU_CODE, with address, phone and email. It adds a constant
    ''' column Type holding 'C'. The Session branch, HOCode binding and CustType filter behave as in
    ''' GetCustomer.
    ''' </summary>
    Public Function Getcorperate_Customer(Optional ByVal cu_code As String = "", Optional HOCode As String = "", Optional CustType As String = "") As DataTable
        Dim _appset As AppSettings = New AppSettings()
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con

            Select Case System.Web.HttpContext.Current.Session("CentralHospital")
                Case "Y"
                    sSql = "   SELECT 'C' Type,CUSTOMER.CU_CODE, "
                    sSql &= "         CUSTOMER.CUC_NAME,CUSTOMER.CUC_ADD1,CUSTOMER.CUC_ADD2,CUSTOMER.CUC_PHONE,CUSTOMER.CUC_EMAIL, "
                    sSql &= "         CUSTOMER.CUC_ALIAS, "
                    sSql &= "         NVL (CUSTOMER.CUC_INSURANCE, 'N') CUC_INSURANCE, "
                    sSql &= "         CUSTOMER_MULTI.CUC_STATUS, "
                    sSql &= "         NVL(CUC_BLACKLISTED,'N') CUC_BLACKLISTED "
                    sSql &= "    FROM CUSTOMER, CUSTOMER_MULTI "
                    sSql &= "   WHERE     (CUSTOMER.CU_CODE = CUSTOMER_MULTI.CU_CODE) "
                    sSql &= "         AND (CUSTOMER_MULTI.MH_CODE = ?) "
                    cmd.Parameters.AddWithValue("?", If(HOCode, ""))
                    sSql &= "         AND (CUSTOMER_MULTI.CUC_STATUS = 'Y') "
                    sSql &= "         AND (CUSTOMER.CUC_STATUS = 'Y') "
                    sSql &= "         AND (CUSTOMER.CU_CODE = ?) "
                    ' This second placeholder binds to CUSTOMER.CU_CODE, so it must be added after
                    ' the HOCode parameter to keep positional order.
                    cmd.Parameters.AddWithValue("?", If(cu_code, ""))
                Case Else
                    sSql = "   SELECT 'C' Type,CUSTOMER.CU_CODE, "
                    sSql &= "         CUSTOMER.CUC_NAME,CUSTOMER.CUC_ADD1,CUSTOMER.CUC_ADD2,CUSTOMER.CUC_PHONE,CUSTOMER.CUC_EMAIL, "
                    sSql &= "         CUSTOMER.CUC_ALIAS, "
                    sSql &= "         NVL (CUSTOMER.CUC_INSURANCE, 'N') CUC_INSURANCE, "
                    sSql &= "         CUC_STATUS, "
                    sSql &= "        '' CUC_BLACKLISTED "
                    sSql &= "    FROM CUSTOMER "
                    sSql &= "   WHERE     "
                    sSql &= "          "
                    sSql &= "          "
                    sSql &= "          (CUSTOMER.CUC_STATUS = 'Y') "
                    sSql &= "         AND (CUSTOMER.CU_CODE = ?) "
                    cmd.Parameters.AddWithValue("?", If(cu_code, ""))
            End Select
            If CustType = "H" Then
                sSql &= "AND CUC_INSURANCE='H' "
            End If
            If CustType = "N" Then
                sSql &= "AND CUC_INSURANCE='N' "
            End If

            sSql &= "ORDER BY CUSTOMER.CUC_NAME ASC "
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

#End Region
#Region "Finantial Year"
    ''' <summary>
    ''' Asks the database function GEN_OPRECEIPT_NO for the next receipt number of the hospital code
    ''' held in the DTO and returns it as text.
    ''' </summary>
    Public Function GenerateReceiptNo(ByVal _dto As DTO) As String
        Dim _appset As AppSettings = New AppSettings()
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try
            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sSql = " SELECT GEN_OPRECEIPT_NO (?) FROM DUAL "
            ' Concatenating with "" turns a Nothing code into an empty string, so the parameter
            ' always receives a string value.
            cmd.Parameters.AddWithValue("?", _dto.MultiHospitalCode & "")
            cmd.CommandText = sSql

            ' If the function returns a database NULL, ToString gives an empty string. If no value
            ' comes back at all, ToString throws, and the catch returns Nothing. The connection is
            ' released only by Dispose in Finally.
            Dim Results As String = cmd.ExecuteScalar.ToString
            Return Results
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a financial-year label from the current system date and the hospital's hon_fmonth
    ''' setting. The result is either the four-digit calendar year or two two-digit year parts
    ''' joined together.
    ''' </summary>
    Public Function GetFinantialYear() As String
        Dim _appset As AppSettings = New AppSettings()
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim pyear As String
        Dim Result As String
        Dim op1 As String
        Dim sSql As String = ""
        Try
            con.ConnectionString = _appset.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' NVL substitutes 4 when hon_fmonth is null, and ExecuteScalar takes the value from
            ' the first hospital row. A non-numeric value makes CDbl throw, and the method then
            ' returns Nothing.
            sSql = "select nvl(hon_fmonth,4) from hospital"
            cmd.CommandText = sSql
            op1 = cmd.ExecuteScalar.ToString
            ' Only a value of exactly 1 yields the plain calendar year. Every other value,
            ' including the default 4, uses the split label, and its cutoff stays at month 3
            ' whatever hon_fmonth holds.
            If CDbl(op1) = 1 Then
                pyear = CStr(Date.Now.Year)
            Else
                If Date.Now.Month <= 3 Then
                    ' Str puts a leading space before a positive number, so Right(..., 2) keeps
                    ' just the last two digits. In February of a year ending in 25 this gives "24"
                    ' & "25" = "2425". In May of that year, the Else branch gives "2526".
                    pyear = Right(Str(Date.Now.Year - 1), 2) & Right(Str(Date.Now.Year), 2)
                Else
                    pyear = Right(Str(Date.Now.Year), 2) & Right(Str(Date.Now.Year + 1), 2)
                End If
            End If
            con.Close()

            Result = pyear
            Return Result
        Catch ex As Exception
            _appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
#End Region
End Class
