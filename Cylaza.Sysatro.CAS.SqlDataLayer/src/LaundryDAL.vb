' Data-access methods for laundry stock, departments, nurse stations and issue/receipt documents.
' Each method opens its own OleDb connection from an AppSettings connection string, builds an SQL
' string, and loads the result into a DataTable or reads a single scalar. The item-stock query
' binds the session value "HOCODE" as a parameter and also embeds it as text. On any exception,
' every method logs through AppSettings.SaveTextToFile and returns Nothing. A Finally block
' disposes the command and connection on both paths.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Reflection

Partial Public Class LaundryDAL
#Region "GetItems"
    ''' <summary>
    ''' Returns active items with their live stock for the session's HOCODE. When Type is non-empty,
    ''' the query also joins LL_DEPTOUTLETSTOCK and reports that table's STOCKQTY as STOCK.
    ''' Otherwise STOCK repeats the live-stock figure already returned as TOTSTOCK. sfilter is a
    ''' name prefix, and _FilterString is extra SQL inserted before the ORDER BY.
    ''' </summary>
    Function GetItems(Optional ByVal sfilter As String = "", Optional ByVal _FilterString As String = "", Optional ByVal [Type] As String = "", Optional ByVal DeptOuCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As Exception
        Dim objDataTable As New DataTable
        Dim objDataReader As OleDbDataReader
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim strSQLstmt As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' RPAD pads ITEMCODE on the right to four characters with '0', so code 12 comes back
            ' as "1200". Oracle's RPAD also cuts longer codes down to four characters. A NULL
            ' REQUIREDQTY is reported as 0.
            strSQLstmt = " Select RPAD(IM.ITEMCODE,4, '0') ITEMCODE, IM.ITEMNAME,nvl(REQUIREDQTY,0) REQUIREDQTY,LLS.LLN_STOCK TOTSTOCK "
            If ([Type] <> "") Then
                strSQLstmt = strSQLstmt & ", STOCKQTY STOCK "
            Else
                strSQLstmt = strSQLstmt & " ,LLS.LLN_STOCK STOCK "
            End If
            strSQLstmt = strSQLstmt & " from LL_ITEMMASTER IM,LL_ITEMLIVESTOCK LLS "
            If ([Type] <> "") Then
                strSQLstmt = strSQLstmt & " , LL_DEPTOUTLETSTOCK "
                strSQLstmt = strSQLstmt & " WHERE "
                ' "D" narrows the department/outlet stock rows by department code (DP_CODE). "N",
                ' "T" and "O" all build the same condition on outlet code (OU_CODE). Each case
                ' also limits that table to the session's HOCODE.
                Select Case [Type]
                    Case "D"
                        strSQLstmt = strSQLstmt & "  IM.ITEMCODE =LL_DEPTOUTLETSTOCK.ITEMCODE "
                        ' DeptOuCode is inlined as a literal, so single quotes are doubled to keep
                        ' the string literal intact.
                        strSQLstmt = strSQLstmt & "  and LL_DEPTOUTLETSTOCK.DP_CODE='" & Replace(DeptOuCode, "'", "''") & "' "
                        strSQLstmt = strSQLstmt & "  and LL_DEPTOUTLETSTOCK.MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "' "
                    Case "N"
                        strSQLstmt = strSQLstmt & "  IM.ITEMCODE =LL_DEPTOUTLETSTOCK.ITEMCODE "
                        strSQLstmt = strSQLstmt & "  and LL_DEPTOUTLETSTOCK.OU_CODE='" & Replace(DeptOuCode, "'", "''") & "' "
                        strSQLstmt = strSQLstmt & "  and LL_DEPTOUTLETSTOCK.MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "' "
                    Case "T"
                        strSQLstmt = strSQLstmt & "  IM.ITEMCODE =LL_DEPTOUTLETSTOCK.ITEMCODE "
                        strSQLstmt = strSQLstmt & "  and LL_DEPTOUTLETSTOCK.OU_CODE='" & Replace(DeptOuCode, "'", "''") & "' "
                        strSQLstmt = strSQLstmt & "  and LL_DEPTOUTLETSTOCK.MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "' "
                    Case "O"
                        strSQLstmt = strSQLstmt & "  IM.ITEMCODE =LL_DEPTOUTLETSTOCK.ITEMCODE "
                        strSQLstmt = strSQLstmt & "  and LL_DEPTOUTLETSTOCK.OU_CODE='" & Replace(DeptOuCode, "'", "''") & "' "
                        strSQLstmt = strSQLstmt & "  and LL_DEPTOUTLETSTOCK.MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "' "
                End Select
                ' The item-to-live-stock join and the active-status test are added after the
                ' case-specific conditions, because the WHERE keyword was already written above.
                strSQLstmt = strSQLstmt & "  AND IM.Status='Y'and LLS.ITEMCODE=IM.ITEMCODE"
            Else
                strSQLstmt = strSQLstmt & " WHERE IM.Status='Y'and LLS.ITEMCODE=IM.ITEMCODE"

            End If
            ' The statement has only this one "?" placeholder, and OleDb binds parameters by
            ' position. Appending "" turns a missing session value into an empty string rather
            ' than Nothing.
            strSQLstmt = strSQLstmt & " and LLS.MH_CODE=? "
            objCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE") & "")
            ' The trimmed filter is appended with no separator or connector. It must therefore
            ' start with its own leading space and AND clause, because it follows the MH_CODE
            ' condition directly.
            If _FilterString.Trim.Length > 0 Then
                strSQLstmt = strSQLstmt + _FilterString.Trim
            End If
            If sfilter.Length > 0 Then
                ' Prefix match that ignores case because both sides are upper-cased. For example,
                ' sfilter "sh" yields like 'SH%' and matches "SHEET" and "Shirt".
                strSQLstmt = strSQLstmt + " and upper(IM.ITEMNAME) like '" + Replace(sfilter.ToUpper, "'", "''") + "%' order by IM.ITEMNAME"
            Else
                strSQLstmt = strSQLstmt + " order by IM.ITEMNAME "
            End If
            objCommand.CommandText = strSQLstmt
            ' The Using block disposes the reader once Load has copied all rows into the table.
            objDataReader = objCommand.ExecuteReader()
            Using objDataReader
                objDataTable.Load(objDataReader)
            End Using
            Return objDataTable
        Catch cn
            ' The exception message, the method and class names, and the request URL are written
            ' to the log. Callers get Nothing instead of an empty table, so they must test for
            ' Nothing before using the result.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & cn.Message.ToString & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return value is fixed, so the connection is closed on both
            ' the success and failure paths.
            objCommand.Dispose()
            objConnection.Dispose()

        End Try
    End Function
#End Region
#Region "GetDepartments"
    ''' <summary>
    ''' Reads active departments from the payroll database, using GetPayrollConnectionString rather
    ''' than the laundry connection. Only departments whose upper-cased code appears in the
    ''' GetEligibleDepartments list are returned, sorted by description.
    ''' </summary>
    Public Function GetDepartments(Optional ByVal sfilter As String = "", Optional senderName As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As Exception
        Dim objDataTable As New DataTable
        Dim objDataReader As OleDbDataReader
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim strSQLstmt As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetPayrollConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            strSQLstmt = " Select A.DP_CODE, A.DPC_DESC from deptmast A where A.DPL_ACTIVE='T' "
            ' The string returned by GetEligibleDepartments is placed verbatim between the IN
            ' parentheses. It must already be a valid SQL value list, such as quoted codes
            ' separated by commas.
            strSQLstmt = strSQLstmt + " and upper(A.DP_CODE) in (" + GetEligibleDepartments() + ")"
            If sfilter.Length > 0 Then
                ' Same case-insensitive prefix match on the description as in GetItems, with
                ' quotes doubled.
                strSQLstmt = strSQLstmt + "       and   upper(A.DPC_DESC) like '" + Replace(sfilter.ToUpper, "'", "''") + "%' order by  A.DPC_DESC "
            Else
                strSQLstmt = strSQLstmt & " order by  A.DPC_DESC "
            End If
            objCommand.CommandText = strSQLstmt
            objDataReader = objCommand.ExecuteReader()
            Using objDataReader
                objDataTable.Load(objDataReader)
            End Using
            Return objDataTable
        Catch cn
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & cn.Message.ToString & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()

        End Try
    End Function
#End Region
#Region "GetNurseStations"
    ''' <summary>
    ''' Lists active nurse stations together with their outlet's description. An empty OutletCode
    ''' returns stations for all outlets. Both the filtered and unfiltered branches sort by station
    ''' description.
    ''' </summary>
    Public Function GetNurseStations(Optional ByVal OutletCode As String = "", Optional ByVal sfilter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As Exception
        Dim objDataTable As New DataTable
        Dim objDataReader As OleDbDataReader
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim strSQLstmt As String = ""

        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            strSQLstmt = " Select A.NS_CODE, A.NSC_DESC, A.NSC_ALIAS,B.OUC_DESC from Nurstation A,Outlet B  "
            strSQLstmt = strSQLstmt & " where A.NSC_STATUS='Y' and A.OU_CODE=B.OU_CODE "
            ' The outlet condition is added only for a non-empty code and is inlined with quotes
            ' doubled.
            If OutletCode.Length > 0 Then strSQLstmt = strSQLstmt + " and  A.OU_CODE='" + Replace(OutletCode, "'", "''") + "' "
            If sfilter.Length > 0 Then
                strSQLstmt = strSQLstmt + "       and   upper(A.NSC_DESC) like '" + Replace(sfilter.ToUpper, "'", "''") + "%'"
                strSQLstmt = strSQLstmt & " order by A.NSC_DESC "
            Else
                strSQLstmt = strSQLstmt & " order by A.NSC_DESC "
            End If
            objCommand.CommandText = strSQLstmt
            objDataReader = objCommand.ExecuteReader()
            Using objDataReader
                objDataTable.Load(objDataReader)
            End Using
            Return objDataTable
        Catch cn
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & cn.Message.ToString & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()

        End Try
    End Function
#End Region
#Region "NextDocNo"
    ''' <summary>
    ''' Computes the next issue/receipt serial as the current maximum IRN_SERIAL plus one. For
    ''' example, a maximum of 41 returns "42". numLength does not affect the result.
    ''' </summary>
    Function NextDocNo(Optional ByVal numLength As Integer = 4) As String
        Dim sValue As String
        Dim strSQLstmt As String = ""
        Dim cn As Exception
        Dim objappSettings As New AppSettings
        Dim objDataTable As New DataTable
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim DocNo As String = ""
        Try
            objConnection.ConnectionString = objappSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            ' MAX over an empty table is NULL, and NULL plus 1 stays NULL, so NVL turns the
            ' first-ever serial into 1.
            strSQLstmt = "Select (NVL(Max(IRN_SERIAL)+1,1)) NextDocNo from LL_ISSUERECEIPTHDR"

            objCommand.CommandText = strSQLstmt
            ' ExecuteScalar returns an Object holding the Oracle number, which is converted
            ' implicitly to a String here.
            DocNo = objCommand.ExecuteScalar
            sValue = DocNo
            Return sValue
        Catch cn
            objappSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & cn.Message.ToString & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()

        End Try

    End Function
#End Region
#Region "NextAmendmentNo"
    ''' <summary>
    ''' Same approach as NextDocNo, applied to IAN_SLNO in LL_ITEMAMENDMENT. It returns "1" when
    ''' that table has no rows.
    ''' </summary>
    Function NextAmendmentNo(Optional ByVal numLength As Integer = 4) As String
        Dim sValue As String
        Dim strSQLstmt As String = ""
        Dim cn As Exception
        Dim objappSettings As New AppSettings
        Dim objDataTable As New DataTable
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim DocNo As String = ""
        Try
            objConnection.ConnectionString = objappSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            strSQLstmt = "Select (NVL(Max(IAN_SLNO)+1,1)) NextDocNo from LL_ITEMAMENDMENT"

            objCommand.CommandText = strSQLstmt
            DocNo = objCommand.ExecuteScalar
            sValue = DocNo
            Return sValue
        Catch cn
            objappSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & cn.Message.ToString & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()

        End Try

    End Function
#End Region
#Region "NextDamageDocNo"
    ''' <summary>
    ''' Same approach as NextDocNo, applied to LDN_SLNO in ll_damage. It returns "1" when that table
    ''' has no rows.
    ''' </summary>
    Function NextDamageDocNo(Optional ByVal numLength As Integer = 4) As String
        Dim sValue As String
        Dim strSQLstmt As String = ""
        Dim cn As Exception
        Dim objappSettings As New AppSettings
        Dim objDataTable As New DataTable
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim DocNo As String = ""
        Try
            objConnection.ConnectionString = objappSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            strSQLstmt = "Select (NVL(Max(LDN_SLNO)+1,1)) NextDocNo from ll_damage"

            objCommand.CommandText = strSQLstmt
            DocNo = objCommand.ExecuteScalar
            sValue = DocNo
            Return sValue
        Catch cn
            objappSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & cn.Message.ToString & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()

        End Try

    End Function
#End Region
#Region "ListofDOCnumbers"

    ''' <summary>
    ''' Returns the issue/receipt document serials of one type raised on ProcessDate, zero-padded to
    ''' numLength digits and sorted by serial. For type "D", DEPTnsName is matched against the
    ''' department code. For every other type it is matched against the outlet code.
    ''' </summary>
    Public Function ListofDOCnumbers(ByVal type As String, ByVal DEPTnsName As String, ByVal ProcessDate As DateTime, Optional ByVal numLength As Integer = 5) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As Exception
        Dim objDataTable As New DataTable
        Dim objDataReader As OleDbDataReader
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim strSQLstmt As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' A negative start in substr keeps the last numLength characters of the zero-prefixed
            ' serial. For example, serial 37 with numLength 5 gives '0000000037' and then '00037'.
            ' Serial 123456 with numLength 5 gives '23456'.
            strSQLstmt = " Select substr( '00000000'||IRN_SERIAL,0-" & numLength & ") DocNumbers from LL_ISSUERECEIPTHDR where IRC_TYPE='" & Replace(type, "'", "''") & "'"
            If type = "D" Then
                strSQLstmt = strSQLstmt + " and IRC_DP_CODE='" & Replace(DEPTnsName, "'", "''") & "'"
            Else
                strSQLstmt = strSQLstmt + " and IRC_OU_CODE='" & Replace(DEPTnsName, "'", "''") & "'"
            End If
            ' ProcessDate is formatted with the invariant culture, so the day-month-year text does
            ' not depend on the server's regional settings. The column and the literal are
            ' converted with the same mask before they are compared.
            strSQLstmt = strSQLstmt + " and To_DATE(IRD_REFDATE,'dd-MM-yy') = To_DATE('" & ProcessDate.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture) & "','dd-MM-yy')"

            strSQLstmt = strSQLstmt & " order by IRN_SERIAL"
            objCommand.CommandText = strSQLstmt
            objDataReader = objCommand.ExecuteReader()
            Using objDataReader
                objDataTable.Load(objDataReader)
            End Using
            Return objDataTable
        Catch cn
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & cn.Message.ToString & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()

        End Try
    End Function
#End Region
#Region "HeaderSearchResultDATA"

    ''' <summary>
    ''' Fetches the header row for a serial number. senderName selects which header table is read,
    ''' and its serial column is compared with serialno. An empty senderName reads the issue/receipt
    ''' header and then swaps the department code for its name. Any other unlisted senderName leaves
    ''' the command text empty, so ExecuteReader throws and the method logs the error and returns
    ''' Nothing.
    ''' </summary>
    Function HeaderSearchResultDATA(ByVal serialno As Integer, Optional senderName As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cn As Exception
        Dim objDataTable As New DataTable
        Dim objDataReader As OleDbDataReader
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim strSQLstmt As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            Select Case senderName
                Case ""
                    ' DPC_DESC is an alias for the department code, not its description. It is
                    ' replaced below. The (+) outer joins keep the header row even when no
                    ' department or nurse station matches the header's codes.
                    strSQLstmt = "Select LL_ISSUERECEIPTHDR. *, LL_ISSUERECEIPTHDR.IRC_DP_CODE DPC_DESC,NURSTATION.NSC_DESC " & _
                           " from LL_ISSUERECEIPTHDR , DEPARTMENT, NURSTATION" & _
                           " where  DEPARTMENT.DP_CODE(+)=LL_ISSUERECEIPTHDR.IRC_DP_CODE and NURSTATION.NS_CODE(+)=LL_ISSUERECEIPTHDR.IRC_OU_CODE and IRN_SERIAL=" & serialno
                    strSQLstmt = strSQLstmt & " order by IRN_SERIAL "

                Case "uniformRequestHRHOD"
                    ' Uniform-request header by URN_SERIAL, with no joins.
                    strSQLstmt = "select LL_UNIFORMREQUESTHDR.*  from LL_UNIFORMREQUESTHDR where  LL_UNIFORMREQUESTHDR.URN_SERIAL=" & serialno
                    strSQLstmt = strSQLstmt & " order by LL_UNIFORMREQUESTHDR.URN_SERIAL"

                Case "uniformCollectionWashing"
                    ' Uniform collection/washing header by UCWN_SERIAL, with no joins.
                    strSQLstmt = "select LL_UNIFORM_CW_HDR.*  from LL_UNIFORM_CW_HDR where LL_UNIFORM_CW_HDR.UCWN_SERIAL=" & serialno
                    strSQLstmt = strSQLstmt & " order by LL_UNIFORM_CW_HDR.UCWN_SERIAL"

                Case "DressMakingRequestTailorHDR"
                    ' An inner join to the tailor master supplies TAILORNAME. A header whose
                    ' tailor code has no master row is not returned.
                    strSQLstmt = "Select LL_DRESSMAKINGREQUESTHDR. *, LL_TAILORMASTER.TAILORNAME " & _
                            " from LL_DRESSMAKINGREQUESTHDR , LL_TAILORMASTER " & _
                            " where   LL_DRESSMAKINGREQUESTHDR.DMRC_TLR_CODE= LL_TAILORMASTER.TAILORCODE and LL_DRESSMAKINGREQUESTHDR.DMRN_SERIAL=" & serialno
                    strSQLstmt = strSQLstmt & " order by LL_DRESSMAKINGREQUESTHDR.DMRN_SERIAL"

                Case "UniformIssueReturnVendorHDR"
                    ' An inner join to the vendor master supplies VENDORNAME. Headers without a
                    ' matching vendor are dropped.
                    strSQLstmt = "Select LL_UnifromIRVendorHDR. *, LL_VENDORMASTER.VENDORNAME" & _
                        " from LL_UnifromIRVendorHDR , LL_VENDORMASTER " & _
                        " where  LL_UnifromIRVendorHDR.UIRVC_Vendor_CODE= LL_VENDORMASTER.VENDORCODE and LL_UnifromIRVendorHDR.UIRVN_SERIAL=" & serialno
                    strSQLstmt = strSQLstmt & " order by LL_UnifromIRVendorHDR.UIRVN_SERIAL"

            End Select
            objCommand.CommandText = strSQLstmt
            objDataReader = objCommand.ExecuteReader()
            Using objDataReader
                objDataTable.Load(objDataReader)
            End Using
            ' Columns are made writable, and DPC_DESC gets a 5000-character limit. This lets the
            ' department name written below replace the shorter code without hitting a read-only
            ' flag or a length limit taken from the loaded data.
            For Each col As DataColumn In objDataTable.Columns
                col.ReadOnly = False
                ' The comparison trims and upper-cases both names, so a column returned as
                ' "dpc_desc" is still widened.
                If col.ColumnName.Trim().ToUpper() = "DPC_DESC".ToString().ToUpper().Trim() Then
                    col.MaxLength = 5000
                End If
            Next
            ' Only the empty-senderName query produces a DPC_DESC column, and only the first row's
            ' code is translated. An empty result skips the lookup and returns the empty table.
            If Len(senderName) <= 0 AndAlso objDataTable.Rows.Count > 0 Then
                ' The code is trimmed before the lookup, and the value returned by
                ' GetDeptNameVIAdeptCode overwrites it in place.
                objDataTable.Rows(0)("DPC_DESC") = GetDeptNameVIAdeptCode(objDataTable.Rows(0)("DPC_DESC").ToString().Trim())
            End If
            Return objDataTable
        Catch cn
            ' Failures here include an unlisted senderName, as well as database errors or a
            ' failing department-name lookup. All are logged the same way and give Nothing.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & cn.Message.ToString & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, cn, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()

        End Try


    End Function

#End Region
End Class
