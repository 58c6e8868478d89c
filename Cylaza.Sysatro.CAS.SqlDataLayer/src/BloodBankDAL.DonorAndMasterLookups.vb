' Read-only lookup queries for the blood bank module, written in Oracle-style SQL (NVL, INITCAP,
' DECODE, || and (+) outer joins). Each method runs the same steps: open its own OleDb connection
' from the AppSettings connection string, build the SQL text, and bind any filters as positional
' "?" parameters in the order they appear in the text. It then loads the whole reader into a new
' DataTable and returns it. No state is shared between methods. On any exception the method writes
' a log line through SaveTextToFile and returns Nothing, so callers must handle both Nothing
' (failure) and an empty table (no rows).
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Config = System.Configuration.ConfigurationManager
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BloodBankDAL


    ''' <summary>
    ''' Returns the distinct code and name pairs of donor types, with no filter and no ORDER BY, so
    ''' row order is whatever the database returns.
    ''' </summary>
    Public Function GetBloodDonorTypes() As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            ' The connection string is read again on every call and the connection is opened
            ' before the command uses it; nothing is pooled or cached in this class.
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            sQuery = "select distinct BDTC_Code, BDTC_Name from BloodDonorTypes"

            objOleDbCommand.CommandText = sQuery

            ' DataTable.Load reads every row before the Using block disposes the reader, so the
            ' returned table stays usable after the Finally block disposes the connection.
            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            ' The log text is built from the method and type names found by reflection, the
            ' exception message and the raw URL of the current HTTP request. The exception is not
            ' rethrown, so a failed query returns Nothing instead of an empty table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and connection are disposed on both
            ' the success path and the failure path.
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Every filter is optional, and an empty string means the filter is not applied. Each
    ''' non-empty filter adds a contains-match on an uppercased column, using the trimmed,
    ''' uppercased value. Passing Nothing for any filter except MHCODE makes .Length throw, which
    ''' the Catch turns into a Nothing result.
    ''' </summary>
    Function GetRegisteredDonors(Optional ByVal Dtype As String = "", Optional ByVal Did As String = "", Optional ByVal Dname As String = "", Optional ByVal Camp As String = "", Optional ByVal Address As String = "", Optional ByVal Mobile As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            ' SALUTATION and Users are inner joins, so a donor without a matching salutation or
            ' user row is left out. Donor types and camps are (+) outer joins, and NVL shows
            ' 'Direct' and '--' when they are missing. The nested REPLACE calls tidy some of the
            ' separator runs that empty address lines leave in the joined Address text.
            sQuery = "select D.dnc_code DonorCode, initcap(S.SAC_ALIAS||' '||D.dnc_Name) Donor, initcap(NVL(T.BDTC_NAME,'Direct')) DonorType, initcap(nvl(C.CAMPC_NAME,'--')) camp,to_char(D.DND_DATE,'dd/MM/yyyy') RegDate ,Replace( REPLACE(D.DNC_ADD1 ||',  ' ||D.DNC_ADD2 ||', '||D.DNC_ADD3||', '||D.DNC_ADD4,', ,',', '),',  ,  ',',') Address, D.DNC_WEIGHT Weight, D.DNC_MOBILE Mobile, nvl(D.DNC_PATIENTID, '--') PatientID, initcap(U.USC_ALIAS) UserName from donorlist D, SALUTATION S, BloodDonorTypes T, BloodBankCamps C, Users U where S.SA_CODE=D.SA_CODE and T.BDTC_CODE(+)=D.DNC_DONORTYPE and C.CAMPN_ID(+)=D.DNC_CAMPID and U.US_CODE=D.DNC_USERCODE"

            ' OleDb binds "?" markers by position, so each If block appends its SQL fragment and
            ' its parameter together. A new filter must do both in the same block, or the values
            ' will bind to the wrong markers.
            If Dtype.Length > 0 Then
                ' T is outer-joined, so a donor with no type has a null BDTC_NAME and is excluded
                ' by any Dtype filter, even though the list shows such donors as 'Direct'.
                sQuery = sQuery & " and upper(T.BDTC_NAME) like '%' || ? || '%'"
                ' The value is matched inside '%' wildcards against the uppercased name. For
                ' example, Dtype " vol " becomes "VOL" and matches any type name containing VOL.
                objOleDbCommand.Parameters.AddWithValue("?", Dtype.Trim.ToUpper)
            End If
            If Did.Length > 0 Then
                sQuery = sQuery & " and upper(D.dnc_code) like '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", Did.Trim.ToUpper)
            End If
            If Dname.Length > 0 Then
                sQuery = sQuery & " and upper(D.dnc_Name) like '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", Dname.Trim.ToUpper)
            End If
            ' Camp is outer-joined as well, so donors shown with '--' in the camp column never
            ' match a camp filter.
            If Camp.Length > 0 Then
                sQuery = sQuery & " and upper(C.CAMPC_NAME) like '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", Camp.Trim.ToUpper)
            End If
            If Address.Length > 0 Then
                ' The filter applies only the inner REPLACE, not both REPLACE calls used for the
                ' displayed Address column, so the text searched can differ slightly from the text
                ' shown.
                sQuery = sQuery & " and upper(replace(D.DNC_ADD1||',  '||D.DNC_ADD2||', '||D.DNC_ADD3||', '||D.DNC_ADD4,', ,',', ')) like '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", Address.Trim.ToUpper)
            End If
            If Mobile.Length > 0 Then
                sQuery = sQuery & " and upper(D.DNC_MOBILE) like '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", Mobile.Trim.ToUpper)
            End If
            ' MHCODE uses Len, which returns 0 for Nothing, so a Nothing MHCODE skips this filter
            ' instead of throwing. Unlike the other filters, this one is an exact equality, not a
            ' contains-match.
            If Len(MHCODE) > 0 Then
                sQuery = sQuery & " and upper(D.MH_CODE) = ? "
                objOleDbCommand.Parameters.AddWithValue("?", Trim(MHCODE.ToUpper))
            End If
            ' Sorting uses the raw DND_DATE column rather than the dd/MM/yyyy text in RegDate, so
            ' the newest registrations come first in true date order.
            sQuery = sQuery & " order by DND_DATE desc"
            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ' Function is using for Displaying Registred Donor details 
    Function GetDonorDetailsWithID(DonorID As String, ByVal MHCODE As String) As DataTable
        ' Returns the full record of one donor, matched exactly on donor code and MH_CODE, and
        ' only when DNC_STATUS is 'Y' in any case. BLOODDONORTYPES is an inner join here, unlike
        ' in GetRegisteredDonors, so a donor whose type code has no match returns no row. Several
        ' columns, such as mobile, weight and patient id, appear twice under different names so
        ' callers can read either one.
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            sQuery = " SELECT D.DNC_CODE DONORCODE, "
            sQuery &= "       D.SA_CODE SACODE, "
            sQuery &= "       TO_CHAR (D.DND_DOB, 'dd/MM/yyyy') DOB, "
            sQuery &= "       INITCAP (D.DNC_NAME) DONOR, "
            sQuery &= "       INITCAP (T.BDTC_NAME) DONORTYPE, "
            sQuery &= "       INITCAP (NVL (C.CAMPC_NAME, '')) CAMP, "
            sQuery &= "       TO_CHAR (D.DND_DATE, 'dd/MM/yyyy') REGDATE, "
            sQuery &= "       DNC_ADD1, "
            sQuery &= "       D.DNC_ADD2, "
            sQuery &= "       D.DNC_ADD3, "
            sQuery &= "       D.DNC_ADD4, "
            sQuery &= "       D.DNC_WEIGHT WEIGHT, "
            sQuery &= "       D.DNC_MOBILE MOBILE, "
            sQuery &= "       NVL (D.DNC_PATIENTID, '') PATIENTID, "
            sQuery &= "       INITCAP (U.USC_ALIAS) USERNAME, "
            sQuery &= "       D.DNC_NATIONALITY, "
            sQuery &= "       N.NCC_NATION, "
            sQuery &= "       D.DNC_OCCUPATION, "
            sQuery &= "       O.OCC_DESC, "
            sQuery &= "       D.DNC_CAMPID, "
            sQuery &= "       D.DNC_DONORTYPE, "
            sQuery &= "       D.DNC_MARRIED, "
            sQuery &= "       D.DNC_RELATIONSTATUS, "
            sQuery &= "       D.DNC_RELATION RELATIONCODE, "
            sQuery &= "       R.REC_DESC RELATIONNAME, "
            sQuery &= "       D.DNC_PATIENTSTATUS, "
            sQuery &= "       D.DNC_PATIENTID, "
            sQuery &= "       D.DNC_MOBILE, "
            sQuery &= "       D.DNC_PHONE, "
            sQuery &= "       D.DNC_WORKPHONE, "
            sQuery &= "       D.DNC_EMAILID, "
            sQuery &= "       D.DNC_WEIGHT, "
            sQuery &= "       D.DNC_GROUP, "
            sQuery &= "       D.DNC_SEX, "
            ' DECODE maps 'M' to Male and 'F' to Female; any other code, or null, yields null for
            ' GENDER.
            sQuery &= "       DECODE (D.DNC_SEX,  'M', 'Male',  'F', 'Female') GENDER, "
            sQuery &= "       S.SAC_ALIAS SAL, "
            ' Marital status and RH type are decoded the same way. Only 'M'/'S' and 'P'/'N' get
            ' labels, while the raw BGC_RHTYPE code is also returned beside the polarity label.
            sQuery &= "       DECODE (D.DNC_MARRIED,  'M', 'Married',  'S', 'Single') MARIATIALSTAT, decode( D.BGC_RHTYPE, 'P' ,'Positive' , 'N' ,'Negative') polarity, D.BGC_RHTYPE , BGC_NAME, "
            ' The blood group alias and the state description come from scalar subqueries, which
            ' give null when no row matches. Oracle raises an error if more than one row matches,
            ' which sends the method to the Catch block.
            sQuery &= "       (SELECT BLOODGROUP.BGC_ALIAS "
            sQuery &= "          FROM BLOODGROUP "
            sQuery &= "         WHERE BLOODGROUP.BG_CODE = D.DNC_GROUP) "
            sQuery &= "          BG,D.NC_CODE,D.ST_CODE, (select NVL(ST_DESC,'') from STATE WHERE ST_CODE= D.ST_CODE ) STATEDESC,D.Dnc_Regptno"
            sQuery &= "  FROM DONORLIST D, "
            sQuery &= "       SALUTATION S, "
            sQuery &= "       BLOODDONORTYPES T, "
            sQuery &= "       BLOODBANKCAMPS C, "
            sQuery &= "       USERS U, "
            sQuery &= "       NATIONALITY N, "
            sQuery &= "       OCCUPATION O, "
            sQuery &= "       RELATION R "
            sQuery &= " WHERE     S.SA_CODE = D.SA_CODE "
            ' The outer joins to camp, occupation, nationality and relation keep the donor row
            ' when those codes are empty, leaving their descriptive columns null.
            sQuery &= "       AND T.BDTC_CODE = D.DNC_DONORTYPE "
            sQuery &= "       AND C.CAMPN_ID(+) = D.DNC_CAMPID "
            sQuery &= "       AND U.US_CODE = D.DNC_USERCODE "
            sQuery &= "       AND O.OC_CODE(+) = D.DNC_OCCUPATION "
            sQuery &= "       AND N.NC_CODE(+) = D.DNC_NATIONALITY "
            sQuery &= "       AND D.DNC_RELATION = R.RE_CODE(+) "
            ' Only donors whose status is 'Y' in any case are returned; other donors yield an
            ' empty table even when the code and MH_CODE match.
            sQuery &= "       AND UPPER (D.DNC_STATUS) = 'Y' "
            sQuery &= "       AND D.DNC_CODE = ? and D.MH_CODE = ?"
            ' The parameters bind in text order: donor code first, then MH_CODE. If() turns a
            ' Nothing argument into an empty string, so neither argument can throw here.
            objOleDbCommand.Parameters.AddWithValue("?", If(DonorID, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the distinct component codes and names under the aliases COMPNTCODE and COMPNTNAME,
    ''' which callers must use as column names. No ORDER BY is applied.
    ''' </summary>
    Public Function GetBloodComponents() As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            sQuery = "select DISTINCT BC_CODE COMPNTCODE, BCC_COMPONENTNAME COMPNTNAME from BLOODCOMPONENT"

            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Names are uppercased in the select list, and DISTINCT applies to the code plus the
    ''' uppercased name, so names that differ only in case under one code collapse to a single row.
    ''' </summary>
    Function GetBloodInfections() As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            sQuery = "select distinct BIC_Code, upper(BIC_Name) BIC_Name from BloodInfections order by BIC_Name"

            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the infections mapped to one screening code through BBSCREENDISEASESMAP. The inner
    ''' join drops map rows whose infection code has no BLOODINFECTIONS row. BstCode is trimmed but
    ''' not uppercased, so the match is exact. A Nothing BstCode throws on Trim and yields Nothing.
    ''' </summary>
    Function GetBloodInfectionsFrmMaster(BstCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            sQuery = "select BM.BST_CODE,BM.BIC_CODE,BI.BIC_NAME from BBSCREENDISEASESMAP BM,BLOODINFECTIONS BI "
            sQuery = sQuery & "      where BM.BST_CODE = ? "
            ' The parameter is added before the rest of the SQL text is appended; this is harmless
            ' because the query has only one "?" marker.
            objOleDbCommand.Parameters.AddWithValue("?", BstCode.Trim)
            sQuery &= "      AND BM.BIC_CODE=BI.BIC_CODE"
            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns active donors (status 'Y') for one MH_CODE, with an optional name-prefix filter and
    ''' an optional exact donor-type code. The MH_CODE marker sits in the base text, so its
    ''' parameter is always bound first, then sfilter, then Dtype. An empty MHCODE is still bound
    ''' and compared, not skipped. A Nothing sfilter or Dtype throws on .Length and yields Nothing.
    ''' </summary>
    Public Function GetDonors(ByVal sfilter As String, Optional ByVal Dtype As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            ' The base text ends with a space, and every appended fragment also ends with one, so
            ' the following "and" or "order by" joins into valid SQL.
            sQuery = "select dnc_code, initcap(dnc_name) dnc_name, DNC_DONORTYPE from donorlist where upper(DNC_STATUS)='Y' and MH_CODE = ? "
            objOleDbCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            If sfilter.Length > 0 Then
                ' This is a prefix match, not a contains-match, and the value is not trimmed. For
                ' example, sfilter "ra" becomes "RA" and matches names starting with RA, but " ra"
                ' matches only names starting with a space.
                sQuery = sQuery & "and upper(dnc_name) like ? || '%' "
                objOleDbCommand.Parameters.AddWithValue("?", sfilter.ToUpper)
            End If
            If Dtype.Length > 0 Then
                ' The donor-type filter compares the uppercased type code exactly, not the type
                ' name used by GetRegisteredDonors.
                sQuery = sQuery & "and upper(DNC_DONORTYPE) = ? "
                objOleDbCommand.Parameters.AddWithValue("?", Dtype.ToUpper)
            End If
            ' Names are sorted in descending order, so Z comes before A.
            sQuery = sQuery & "order by dnc_name desc"
            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ' This function is used to get List of Back Front Types 

    Function GetBloodBackFrontTypes() As DataTable
        ' Rows are ordered by the sorder column, which is not returned, so callers get the display
        ' order without the sort key.
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            sQuery = "select BBFD_code, BBFD_name from BloodBackFrontDetails order by sorder"

            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ' This function is used to get Marked lab technicians 

    Function GetBBMarkedLabTechnicians(ByVal sfilter As String) As DataTable
        ' Returns only technicians that have a row in BLOODBANKTECH, with an optional name-prefix
        ' filter. There is no DISTINCT, so a technician listed twice in BLOODBANKTECH appears
        ' twice. A Nothing sfilter throws on .Length and yields Nothing.
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            sQuery = " select  BT.LT_CODE, initcap(LC.LTC_DESC) LTC_DESC from BLOODBANKTECH BT ,LABTECHNICIAN LC where LC.LT_CODE=BT.LT_CODE "
            If sfilter.Length > 0 Then
                ' The base text ends with a space, and this fragment also ends with one before
                ' ORDER BY is appended, so the joined text stays valid.
                sQuery = sQuery & "and upper(LTC_DESC) like ? || '%' "
                objOleDbCommand.Parameters.AddWithValue("?", sfilter.ToUpper)
            End If
            sQuery &= "ORDER BY LC.LTC_DESC"
            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every lab technician, with an optional name-prefix filter matched against the
    ''' uppercased description.
    ''' </summary>
    Function GetLabTechnicians(ByVal sfilter As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            ' "where 1=1" lets the optional filter always start with "and", without checking
            ' whether a WHERE clause already exists.
            sQuery = "select distinct LT_CODE, initcap(LTC_DESC) LTC_DESC from LABTECHNICIAN where 1=1 "
            If sfilter.Length > 0 Then
                sQuery = sQuery & "and upper(LTC_DESC) like ? || '%' "
                objOleDbCommand.Parameters.AddWithValue("?", sfilter.ToUpper)
            End If
            sQuery &= "order by LTC_DESC"
            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns doctors that have a BLOODBANKDOCTOR row. DISTINCT removes the duplicates that
    ''' several mapping rows for one doctor would produce.
    ''' </summary>
    Function GetDoctors(ByVal sfilter As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""
        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            sQuery = "select distinct DOCTOR.DO_CODE, initcap(DOCTOR.DOC_NAME) DOC_NAME from DOCTOR,BLOODBANKDOCTOR where DOCTOR.DO_CODE=BLOODBANKDOCTOR.DO_CODE "
            If sfilter.Length > 0 Then
                sQuery = sQuery & "and upper(DOC_NAME) like ? || '%' "
                objOleDbCommand.Parameters.AddWithValue("?", sfilter.ToUpper)
            End If
            ' The leading space keeps ORDER BY separate even when the filter fragment is not
            ' appended; the base text already ends with a space, so the extra one is harmless.
            sQuery &= " order by DOC_NAME"
            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns distinct IT_CODE and description pairs from MEDDESC, with the same optional
    ''' uppercase prefix filter on ITC_DESC and the same "where 1=1" pattern as GetLabTechnicians. A
    ''' Nothing sfilter throws on .Length and yields Nothing.
    ''' </summary>
    Function Bbank_RName(ByVal sfilter As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objDataTable As DataTable
        Dim objOleDbCommand As New OleDbCommand
        Dim objConnection As New OleDbConnection
        Dim sQuery As String

        sQuery = ""

        objDataTable = New DataTable

        Try

            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objOleDbCommand.Connection = objConnection
            sQuery = "select distinct MEDDESC.IT_CODE, initcap(MEDDESC.ITC_DESC) ITC_DESC from MEDDESC where 1=1 "
            If sfilter.Length > 0 Then
                sQuery = sQuery & "and upper(ITC_DESC) like ? || '%' "
                objOleDbCommand.Parameters.AddWithValue("?", sfilter.ToUpper)
            End If
            ' Results are sorted by description; with no filter, every MEDDESC row is returned in
            ' that order.
            sQuery &= " order by ITC_DESC"

            objOleDbCommand.CommandText = sQuery

            Using objDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader
                objDataTable.Load(objDataReader)
            End Using

            Return objDataTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

End Class
