' Reads blood bank stock data over OleDb for reports: the active bag suppliers, bulk and opening
' stock headers with bag counts and component summaries, the unissued bags of one stock, and bag
' expiry counts. Each function opens its own connection from the AppSettings connection string. It
' builds SQL with positional "?" placeholders, so parameters must be added in the same order the
' placeholders appear. It loads the result into a DataTable and disposes the command and
' connection in Finally. RetrieveBulkStocks calls GetComponentsForBulkStocks once per result row.
' On any exception a function logs through SaveTextToFile and returns Nothing, or an empty string
' for the component summary, so callers must handle a Nothing table.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.SqlDataLayer.CylazaExceptionHandler
Imports Microsoft.VisualBasic


Partial Public Class BloodBankDAL

#Region " BloodBank Bags Report "

    ''' <summary>
    ''' Returns active suppliers (status 'Y') sorted by name, optionally narrowed by a
    ''' case-insensitive substring of the supplier name.
    ''' </summary>
    Public Function BloodBankBagSupplers(ByVal sWord As String, ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection

        ' Creating the Command Text as per enquiry

        Dim strQuery As String = ""

        Dim dtResults As New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()

            objCommand.Connection = objConnection

            ' ContactNo falls back from mobile to phone to the literal '--', so the column is
            ' never null.
            strQuery = "select B.suppliercode," & _
                        "initcap(B.suppliername) suppliername, " & _
                        "Initcap(B.Address) Address, " & _
                        "nvl(B.MOBILENUM,nvl(B.PHONENUM,'--')) ContactNo " & _
                        "from BloodBank_BagSupplier B where B.status='Y'"

            ' A blank or whitespace-only sWord adds no filter. Otherwise "ab " becomes the
            ' parameter "%AB%", which is matched against upper(suppliername). A Nothing sWord
            ' throws here, and the Catch turns that into a Nothing result.
            If sWord.Trim.Length > 0 Then
                strQuery = strQuery & " and upper(suppliername) like ?"
                objCommand.Parameters.AddWithValue("?", "%" & sWord.Trim.ToUpper & "%")
            End If

            strQuery = strQuery & " order by suppliername"

            'write the select command text
            objCommand.CommandText = strQuery

            'create data reader
            Using objDataReader As OleDbDataReader = objCommand.ExecuteReader()
                dtResults.Load(objDataReader)
            End Using

            'return the datatable
            Return dtResults

        Catch ex As Exception
            ' The logged message combines the class name, method name, exception message and the
            ' current HTTP request's RawUrl.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
                                       & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return in Try or Catch, so the connection is released on both
            ' success and failure.
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per stock header whose category is not 'NS', with 'OS' labelled Opening
    ''' Stock and every other category labelled Bulk Stock. TotalBags is the count of detail rows
    ''' under the header. Components starts as the literal 'Test' and is replaced after loading.
    ''' </summary>
    Public Function RetrieveBulkStocks(ByVal StockID As String, ByVal EntryDate As DateTime, ByVal LabTech As String, ByVal Supplier As String, ByVal MHCODE As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection

        Dim strQuery As String = ""

        Dim dtResults As New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()

            objCommand.Connection = objConnection

            strQuery = "select H.BCSH_PROCESSCODE as StockID, decode(H.BCSH_CATEGORY,'OS','Opening Stock','Bulk Stock') Category, " & _
                       " H.BCSH_PROCESSDATE  as EntryDate, initcap(L.LTC_DESC) LabTech, H.BCSH_PROCESSBY TechCode, initcap(nvl(S.SUPPLIERNAME,'')) SupplierName, " & _
                       "initcap(nvl(S.ADDRESS,'')) SupplierAddress,nvl(S.MOBILENUM,nvl(S.PHONENUM,'')) SupplierPhone, H.BCSH_SUPPLIERID SupplierCode, 'Test' Components, " & _
                       "count(D.BCSD_HEADERCODE ) TotalBags "
            ' The supplier join is an Oracle outer join (+), so headers without a supplier still
            ' appear with blank supplier fields. The lab technician join is inner, so a header
            ' whose technician is not found is dropped.
            strQuery = strQuery & "from BloodComponentStockHeader H, BloodComponentStockDetail D, BLOODBANK_BAGSUPPLIER S, Labtechnician L " & _
                       " where D.BCSD_HEADERCODE=H.BCSH_PROCESSCODE and S.SUPPLIERCODE(+)=H.BCSH_SUPPLIERID and L.LT_CODE=H.BCSH_PROCESSBY and H.BCSH_CATEGORY <> 'NS' "

            ' StockID is compared exactly and untrimmed. OleDb binds by position, so the
            ' parameters are added in placeholder order: StockID, LabTech, Supplier, MHCODE.
            If StockID.Length > 0 Then
                strQuery = strQuery & "and H.BCSH_PROCESSCODE=?"
                objCommand.Parameters.AddWithValue("?", StockID)
            End If

            ' In VB, Nothing for a DateTime is its default value, so passing that skips the date
            ' filter. Otherwise the date is inlined as an invariant dd/MM/yyyy literal and
            ' compared by day only through trunc.
            If EntryDate <> Nothing Then
                strQuery = strQuery & " and trunc(H.BCSH_PROCESSDATE)=to_date('" & EntryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY') "
            End If

            If LabTech.Trim.Length > 0 Then
                strQuery = strQuery & " and upper(L.LTC_DESC) like ?"
                objCommand.Parameters.AddWithValue("?", "%" & LabTech.Trim.ToUpper & "%")
            End If

            If Supplier.Trim.Length > 0 Then
                strQuery = strQuery & " and upper(S.SUPPLIERNAME) like ?"
                objCommand.Parameters.AddWithValue("?", "%" & Supplier.Trim.ToUpper & "%")
            End If

            ' Len treats a Nothing MHCODE as 0, so no site filter is applied. A value is
            ' uppercased and trimmed before being compared to upper(H.MH_CODE).
            If Len(MHCODE) > 0 Then
                strQuery = strQuery & " and upper(H.MH_CODE) = ? "
                objCommand.Parameters.AddWithValue("?", Trim(MHCODE.ToUpper))
            End If

            ' Every non-aggregated selected column must appear in this GROUP BY, so adding a
            ' column to the SELECT means adding it here too. The to_number ordering requires
            ' numeric process codes, or the query fails.
            strQuery = strQuery & " GROUP BY H.BCSH_PROCESSCODE, H.BCSH_PROCESSDATE, L.LTC_DESC, S.SUPPLIERNAME, H.BCSH_CATEGORY, " & _
                      "H.BCSH_PROCESSBY, S.ADDRESS, S.MOBILENUM, S.PHONENUM, H.BCSH_SUPPLIERID order by to_number(H.BCSH_PROCESSCODE) desc"

            'write the select command text
            objCommand.CommandText = strQuery

            'create data reader
            Using objDataReader As OleDbDataReader = objCommand.ExecuteReader
                dtResults.Load(objDataReader)
            End Using

            ' Columns loaded from a reader may be read-only, so this makes them writable for the
            ' Components overwrite below. The name test is a case-sensitive match against
            ' "COMPONENTS", so MaxLength is raised only when the provider reports that alias in
            ' upper case.
            For Each objcol As DataColumn In dtResults.Columns
                objcol.ReadOnly = False
                If objcol.ColumnName.Trim = "Components".ToString.ToUpper.Trim Then
                    objcol.MaxLength = 5000
                End If
            Next

            'return the datatable
            If dtResults.Rows.Count > 0 Then
                ' Each row costs one more query and connection through GetComponentsForBulkStocks.
                ' If that call fails, the row gets an empty string instead of failing the whole
                ' table.
                For intX As Integer = 0 To dtResults.Rows.Count - 1
                    dtResults.Rows(intX)("Components") = GetComponentsForBulkStocks(dtResults.Rows(intX)("StockID").ToString.Trim, MHCODE)
                Next
            End If

            Return dtResults

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
                                       & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds a one-line summary of component counts for one stock, such as "X - 3,Y - 2". A
    ''' component whose name is 'R001' is shown with its RBC type name in parentheses.
    ''' </summary>
    Public Function GetComponentsForBulkStocks(ByVal StockID As String, ByVal MHCODE As String) As String

        Dim objAppSettings As New AppSettings
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection

        Dim strQuery As String = ""
        Dim StrComponents As Object
        Dim StrComponentNameWithCount As String = ""

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()

            objCommand.Connection = objConnection

            ' COUNT runs per GROUP BY group, and the outer XMLAGG folds all groups into one row,
            ' appending ',' after each entry. SUBSTR then keeps text up to just before the last
            ' comma: "X - 3,Y - 2," becomes "X - 3,Y - 2".
            strQuery = "SELECT   SUBSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(DECODE (BC.BCC_COMPONENTNAME, 'R001',    BC.BCC_COMPONENTNAME|| '('|| TRIM (T.BRT_TYPENAME)|| ')', BC.BCC_COMPONENTNAME)|| ' - '|| COUNT (D.BCSD_COMPONENT)),',').EXTRACT('//text()'))) , 1, INSTR(TRIM (XMLAGG(XMLELEMENT(E,TRIM(DECODE (BC.BCC_COMPONENTNAME, 'R001',    BC.BCC_COMPONENTNAME|| '('|| TRIM (T.BRT_TYPENAME)|| ')', BC.BCC_COMPONENTNAME)|| ' - '|| COUNT (D.BCSD_COMPONENT)),',').EXTRACT('//text()'))) , ',', -1)-1) "
            strQuery = strQuery + "ComponentName FROM BloodComponentStockDetail D, BloodComponentStockHeader H, Bloodcomponent BC, BloodRBCTypes T "
            strQuery = strQuery & "WHERE BC.BC_CODE = D.BCSD_COMPONENT and D.BCSD_HEADERCODE=H.BCSH_PROCESSCODE AND D.BCSD_TYPE = T.BRT_TYPECODE(+) and H.BCSH_CATEGORY <> 'NS'  and D.BCSD_HEADERCODE=? and D.MH_CODE=? "
            ' Nothing arguments are bound as empty strings. MH_CODE is matched exactly on the
            ' detail rows, with no case folding.
            objCommand.Parameters.AddWithValue("?", If(StockID, ""))
            objCommand.Parameters.AddWithValue("?", If(MHCODE, ""))

            strQuery = strQuery & "GROUP BY D.BCSD_HEADERCODE, BC.BCC_COMPONENTNAME, T.BRT_TYPENAME, D.BCSD_COMPONENT"

            'write the select command text
            objCommand.CommandText = strQuery

            ' ExecuteScalar reads the first column of the first row. A missing row gives Nothing
            ' and a null aggregate gives DBNull, whose text is empty, so both end as "".
            StrComponents = objCommand.ExecuteScalar()

            If Not IsNothing(StrComponents) Then
                If Len(StrComponents.ToString.Trim) > 0 Then
                    StrComponentNameWithCount = StrComponents.ToString.Trim
                End If
            End If

            Return StrComponentNameWithCount

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
                                       & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists each bag of one stock that is still unissued (D.BCSD_ISSUEDSTATUS 'N'), excluding 'NS'
    ''' headers. Blood group and component are inner joins, while RBC type and rack are outer joins
    ''' that may be blank. Bleed and expiry dates come back as formatted text, not date values.
    ''' There is no ORDER BY, so row order is not fixed.
    ''' </summary>
    Public Function RetriveBulkStockDetailsOfBags(ByVal StockID As String, ByVal MHCODE As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection

        Dim strQuery As String = ""

        Dim dtResults As New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()

            objCommand.Connection = objConnection

            strQuery = "select D.BCSH_BG_CODE BloodGroupCode, G.BGC_ALIAS BloodGroupName, D.BCSD_COMPONENT ComponentCode, C.BCC_COMPONENTNAME ComponentName, "
            strQuery = strQuery & "D.BCSD_TYPE TypeCode, Initcap(T.BRT_TYPENAME) TypeName, D.BCSD_FINALBAGNO BagNo, D.BCSD_SEGMENTNO SegmentNo, D.BCSH_LOTNO LotNo, D.BCSD_BLOODVOLUME BloodVolume, "
            strQuery = strQuery & "decode(D.BCSH_OSOBSCREENING,'Y','Yes','No') ScreenStatus,  to_char(D.BCSD_BLEEDDATE,'dd/MM/yyyy HH12:MI:SS AM') BleededDate,  to_char(D.BCSH_EXPIRYDATE,'dd/MM/yyyy') ExpiryDate, D.BCSD_EXPIRYPERIODDAYS ExpiryPeriodDays, D.BCSD_RACKID RackCode, R.BBRC_RACKNAME RackName, "
            strQuery = strQuery & "Initcap(D.BCSD_REMARKS) Remarks  " & _
                                  " from BloodComponentStockHeader H, BloodComponentStockDetail D, BloodGroup G, BloodComponent C, BloodRBCTypes T, BLOODBANKRACKS R "
            strQuery = strQuery & "WHERE D.BCSD_HEADERCODE = H.BCSH_PROCESSCODE and G.BG_CODE=D.BCSH_BG_CODE and C.BC_CODE=D.BCSD_COMPONENT and D.BCSD_TYPE=T.BRT_TYPECODE(+) "
            strQuery = strQuery & "and R.BBRC_RACKID(+)=D.BCSD_RACKID and H.BCSH_CATEGORY<>'NS' and H.BCSH_PROCESSCODE=? and H.MH_CODE=? and D.BCSD_ISSUEDSTATUS='N' "
            objCommand.Parameters.AddWithValue("?", If(StockID, ""))
            objCommand.Parameters.AddWithValue("?", If(MHCODE, ""))


            'write the select command text
            objCommand.CommandText = strQuery

            'create data reader
            Using objDataReader As OleDbDataReader = objCommand.ExecuteReader
                dtResults.Load(objDataReader)
            End Using

            'return the datatable
            Return dtResults

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
                                       & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns exactly four rows, ordered by SortOrder 1 to 4, each counting unissued bags at one
    ''' site. ARE counts expiry on or before today, D7E expiry before today plus seven days, DME
    ''' expiry before the same day next month, and DTE expiry exactly today. The ranges overlap, so
    ''' a bag expiring today counts in all four, and already expired bags also count in ARE, D7E and
    ''' DME.
    ''' </summary>
    Public Function BagsExpiryInfo(ByVal MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection

        ' Creating the Command Text as per enquiry

        Dim strQuery As String = ""

        Dim dtResults As New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()

            objCommand.Connection = objConnection

            ' Bags is a constant empty string, which Oracle treats as null, so the column carries
            ' no data from the query.
            strQuery = "select 1 SortOrder, count(D.BCSD_FINALBAGNO) BagCNTs, 'ARE' ExpiryStatus, " & _
                        " '' Bags " & _
                        " from BloodComponentStockDetail D where D.MH_CODE=? and D.BCSD_ISSUEDSTATUS='N' " & _
                        "and trunc(D.BCSH_EXPIRYDATE)<=trunc(sysdate) "


            strQuery = strQuery & "union all "
            strQuery = strQuery & "select 2 SortOrder, count(D.BCSD_FINALBAGNO) BagCNTs, 'D7E' ExpiryStatus, " & _
                        "'' Bags " & _
                        "from BloodComponentStockDetail D where D.MH_CODE=? and D.BCSD_ISSUEDSTATUS='N' " & _
                        "and trunc(D.BCSH_EXPIRYDATE)<trunc(sysdate+7) "


            strQuery = strQuery & "union all "
            strQuery = strQuery & "select 3 SortOrder, count(D.BCSD_FINALBAGNO) BagCNTs, 'DME' ExpiryStatus, " & _
                       "'' Bags " & _
                       "from BloodComponentStockDetail D where D.MH_CODE=? and D.BCSD_ISSUEDSTATUS='N' " & _
                       "and trunc(D.BCSH_EXPIRYDATE)<trunc(ADD_MONTHS(sysdate,1)) "

            strQuery = strQuery & "union all "
            strQuery = strQuery & "select 4 SortOrder, count(D.BCSD_FINALBAGNO) BagCNTs, 'DTE' ExpiryStatus, " & _
                       "'' Bags " & _
                       " from BloodComponentStockDetail D where D.MH_CODE=? and D.BCSD_ISSUEDSTATUS='N' " & _
                       "and trunc(D.BCSH_EXPIRYDATE)=trunc(sysdate) order by SortOrder "

            ' Each of the four union branches has its own placeholder, so MHCODE is bound four
            ' times. The loop count must match the number of "?" in the query.
            For intX As Integer = 1 To 4
                objCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            Next


            'write the select command text
            objCommand.CommandText = strQuery

            'create data reader
            Using objDataReader As OleDbDataReader = objCommand.ExecuteReader()
                dtResults.Load(objDataReader)
            End Using

            'return the datatable
            Return dtResults

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
                                       & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

#End Region

End Class
