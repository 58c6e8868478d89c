' Builds Oracle SQL text by string concatenation and runs it over OleDb to supply lists and
' lookups for a clinical web front end: hospitals, doctors, nursing stations, departments, patient
' types, menus, inpatients, notes, ICD codes, investigations, dosage frequencies, visits, beds,
' procedures and visit requests. Every public method follows one pattern. It creates an
' AppSettings for the connection string and error logging, opens a fresh OleDbConnection and runs
' one or two commands. It then loads the result into a DataTable or reads a scalar, and disposes
' the connection and command in Finally. No state is shared between calls, and no method has to be
' called before another. Most list methods wrap an inner ordered query in ROW_NUMBER() and keep
' only the rows of the requested page. Caught exceptions are logged with the request URL and
' turned into an empty table, Nothing or the unset scalar, never rethrown.
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
''' <summary>
''' The class has no fields, and each method creates and disposes its own connection, so one
''' instance carries nothing from one call to the next.
''' </summary>
Public Class EMRAppDAL

    ''' <summary>
    ''' This Method will retrun hosptial list
    ''' </summary>
    ''' <param name="sUserCode"></param>
    ''' <param name="sHospitalCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetHospitalList(sUserCode As String, Optional sHospitalCode As String = "", Optional ListCount As Integer = 100, Optional sSearchTerm As String = "") As DataTable
        ' Lists the active hospitals linked to sUserCode through userclinics, ordered with the
        ' user's default hospital first and the rest by description. Only the first ListCount rows
        ' are returned; there is no page offset. sHospitalCode narrows the list to one hospital,
        ' and sSearchTerm narrows it to a case-insensitive substring of the description.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Try
            ' The connection string is read from AppSettings on every call, and the connection
            ' lives only for the span of this method.
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sSql = "Select * from ("
            ' decode(C.USC_DEFAULT_MHCODE, a.MH_CODE, 0, 1) gives 0 to the user's default hospital
            ' and 1 to every other. Ordering on it first therefore puts the default at Rownumber
            ' 1, and the same decode produces the DefaultHospital 'Y'/'N' column.
            sSql = sSql & " Select a.MH_CODE,a.MHC_DESC,decode(C.USC_DEFAULT_MHCODE,a.MH_CODE,'Y','N') DefaultHospital,row_number() over(order by decode(C.USC_DEFAULT_MHCODE,a.MH_CODE,0,1),MHC_DESC ) Rownumber from multihospital A, userclinics B,users C where "
            sSql = sSql & "a.mh_code=b.mh_code  "
            ' Each single quote in the value is doubled before it is placed inside a SQL string
            ' literal, so a value such as O'Neil stays one literal. Most text values concatenated
            ' into SQL in this class get the same Replace.
            sSql = sSql & "and b.us_code='" & sUserCode.Replace("'", "''") & "'  "
            sSql = sSql & "and b.us_code=c.us_code "
            If Not String.IsNullOrEmpty(sHospitalCode) Then
                sSql = sSql & "and a.MH_CODE='" & sHospitalCode.Replace("'", "''") & "' "
            End If
            If Not String.IsNullOrEmpty(sSearchTerm) Then
                ' The term is upper-cased and wrapped in % on both sides, so it matches anywhere
                ' in the upper-cased description. An empty or Nothing term adds no condition.
                sSql = sSql & "and upper(a.MHC_DESC) like '%" & sSearchTerm.ToUpper.Replace("'", "''") & "%' "
            End If
            ' nvl(MHC_STATUS,'Y') treats a hospital with no status as active.
            sSql = sSql & "and nvl(A.MHC_STATUS,'Y')='Y' order by decode(C.USC_DEFAULT_MHCODE,a.MH_CODE,0,1) ,MHC_DESC  "
            ' ListCount is appended as a plain number. With the default 100, rows 1 to 100 are
            ' kept; a value of 0 or less keeps no rows, because row_number starts at 1.
            sSql = sSql & " ) where  Rownumber<=" & ListCount
            SqlCommand.CommandText = sSql

            ' DataTable.Load consumes the whole reader inside the Using block, so the reader is
            ' closed before the connection.
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            SqlConnection.Close()
            Return objDataTable

        Catch ex As System.Exception
            ' The log line records the class and method names, the message and
            ' HttpContext.Current.Request.RawUrl, so it expects to run inside an HTTP request. The
            ' caller then gets the table as it stood when the failure happened, instead of an
            ' exception.
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return objDataTable
        Finally
            ' Dispose runs on both paths, so the connection is also released when an exception
            ' skipped the Close above.
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This Method will return doctor list
    ''' </summary>
    ''' <param name="sUserCode" ></param>
    ''' <param name="sUserType"> </param>
    ''' <param name="sHospitalCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDoctorList(sUserCode As String, sUserType As String, sHospitalCode As String, Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1, Optional sSearchTerm As String = "", Optional deparmentCode As String = "", Optional doCode As String = "") As DataTable
        ' Returns one page of active doctors for sHospitalCode, ordered by name, and picks its
        ' joins from sUserType and deparmentCode. A 'D' user with a department gets that
        ' department's consulting doctors. A 'D' user without one gets only the doctors linked to
        ' sUserCode in userdrlink for that hospital. Any other user type gets every active doctor
        ' of the hospital.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            ' PageNumber becomes zero-based here, and the bound at the end of each branch runs
            ' from PageNumber*ListCount+1 to PageNumber*ListCount+ListCount. Page 3 of 20 gives
            ' 2*20+1 = 41 to 60; page 1 of 100 gives 1 to 100.
            PageNumber = PageNumber - 1
            If sUserType = "D" Then

                sSql = "Select * from ("
                sSql = sSql & " Select A.doc_name,a.do_code,A.doc_qual Qualification,  "
                sSql = sSql & " row_number() over(order by A.doc_name ) Rownumber  "
                sSql = sSql & "from doctor A,doctor_multi B  "
                ' The FROM list and the join conditions below switch together on deparmentCode.
                ' Speciality and department are added only in the department case and userdrlink
                ' only otherwise, so each table added here has its matching join further down.
                If deparmentCode <> "" Then
                    sSql = sSql + " ,speciality s,DEPARTMENT d  "
                Else
                    sSql = sSql & ",userdrlink C  "
                End If
                sSql = sSql & "where B.mh_code='" & sHospitalCode.Replace("'", "''") & "'  "
                sSql = sSql & "and A.DOC_STATUS='Y' "
                sSql = sSql & "and B.DOC_STATUS='Y' "
                sSql = sSql & "and a.do_code=b.do_code "
                If deparmentCode <> "" Then
                    ' A doctor reaches a department through the doctor's speciality: a.sp_code =
                    ' s.sp_code, then s.dp_code = d.dp_code.
                    sSql = sSql + " AND   s.dp_code = d.dp_code (+)"
                    sSql = sSql + " AND a.sp_code = s.sp_code"
                Else
                    sSql = sSql & "and a.do_code=c.do_code "
                    ' Requiring the link's ud_mhcode to equal the hospital of the doctor_multi row
                    ' keeps out links the user holds for other hospitals.
                    sSql = sSql & "and b.mh_code=c.ud_mhcode  "
                End If
                If Not String.IsNullOrEmpty(sSearchTerm) Then
                    sSql = sSql & "and upper(a.doc_name) like '%" & sSearchTerm.ToUpper.Replace("'", "''") & "%' "
                End If
                If deparmentCode <> "" Then
                    sSql = sSql & "  AND  d.DP_CODE = '" & deparmentCode.Replace("'", "''") & "'"
                    If doCode <> "" Then
                        ' doCode is escaped and placed as one literal inside NOT IN, so it removes
                        ' exactly that one doctor code from the department list.
                        sSql = sSql & "  AND a.DO_CODE not  in('" & doCode.Replace("'", "''") & "')"
                    End If
                    ' Only departments that are active and marked for consultation contribute
                    ' doctors.
                    sSql = sSql & "  AND d.DPC_STATUS = 'Y'"
                    sSql = sSql & " AND d.DPC_CONSULT ='Y' "
                Else
                    ' Without a department, the list is limited to the doctors linked to this
                    ' user.
                    sSql = sSql & "and C.us_code='" & sUserCode.Replace("'", "''") & "'  "
                End If

                ' row_number uses the same doc_name order as the inner ORDER BY, so each page is a
                ' contiguous slice of the alphabetical list.
                sSql = sSql & " order by A.doc_name ) where  RowNumber between " & PageNumber * ListCount + 1 & "   and " & PageNumber * ListCount + ListCount
            Else
                ' For user types other than 'D' no user link is checked. The doctor's status in
                ' doctor and in doctor_multi must both be 'Y'.
                sSql = "Select * from ("
                sSql = sSql & " Select A.doc_name,a.do_code,A.doc_qual Qualification,  "
                sSql = sSql & " row_number() over(order by A.doc_name ) Rownumber  "
                sSql = sSql & "from doctor A,doctor_multi B  "
                sSql = sSql & "where B.mh_code='" & sHospitalCode.Replace("'", "''") & "'  "
                sSql = sSql & "and A.DOC_STATUS='Y' "
                sSql = sSql & "and B.DOC_STATUS='Y' "
                If Not String.IsNullOrEmpty(sSearchTerm) Then
                    sSql = sSql & "and upper(a.doc_name) like '%" & sSearchTerm.ToUpper.Replace("'", "''") & "%' "
                End If
                sSql = sSql & "and a.do_code=b.do_code "
                sSql = sSql & " order by A.doc_name ) where  RowNumber between " & PageNumber * ListCount + 1 & "   and " & PageNumber * ListCount + ListCount
            End If

            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            SqlConnection.Close()
            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Like GetHospitalList, a failure yields the DataTable as it stood rather than
            ' Nothing.
            Return objDataTable
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' This Method will return NS list
    ''' </summary>
    ''' <param name="sUserCode"></param>
    ''' <param name="sUserType"></param>
    ''' <param name="sHospitalCode"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNSList(sUserCode As String, sUserType As String, sHospitalCode As String, Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1, Optional sSearchTerm As String = "") As DataTable
        ' Returns one page of active nursing stations of sHospitalCode, ordered by description. A
        ' 'D' user type sees every active station of the hospital. Any other user sees only the
        ' stations whose outlet (Nurstation.ou_code) is assigned to sUserCode in assign_outlet for
        ' module 'NS', matched within the same hospital.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            ' Zero-based page: page 1 of 100 keeps rows 1 to 100, and page 2 keeps 101 to 200.
            PageNumber = PageNumber - 1
            ' The branch is chosen only by the exact value "D"; any other string, including a
            ' lower-case "d", takes the outlet-assignment path.
            If sUserType = "D" Then
                sSql = " Select * from ( "
                sSql = sSql & "Select A.NSC_DESC,a.NS_CODE,   "
                sSql = sSql & "row_number() over(order by A.NSC_DESC ) Rownumber   "
                sSql = sSql & "from Nurstation A  "
                sSql = sSql & "where A.NSC_MHCODE='" & sHospitalCode.Replace("'", "''") & "' "
                If Not String.IsNullOrEmpty(sSearchTerm) Then
                    sSql = sSql & "and upper(a.NSC_DESC) like '%" & sSearchTerm.ToUpper.Replace("'", "''") & "%' "
                End If
                sSql = sSql & "and A.NSC_STATUS='Y'   "
                sSql = sSql & " order by A.NSC_DESC )  where  RowNumber between " & PageNumber * ListCount + 1 & "   and " & PageNumber * ListCount + ListCount
            Else
                sSql = " Select * from ( "
                sSql = sSql & "Select A.NSC_DESC,a.NS_CODE,   "
                sSql = sSql & "row_number() over(order by A.NSC_DESC ) Rownumber   "
                sSql = sSql & "from Nurstation A,outlet B,assign_outlet C  "
                sSql = sSql & "where A.NSC_MHCODE='" & sHospitalCode.Replace("'", "''") & "' "
                sSql = sSql & "and A.NSC_STATUS='Y'   "
                sSql = sSql & "and A.ou_code=b.ou_code "
                ' The outlet must belong to the same hospital as the station (OUC_MHCODE), not
                ' just share its code.
                sSql = sSql & "and a.NSC_MHCODE=b.OUC_MHCODE   "
                sSql = sSql & "and b.ou_code=c.ou_code "
                If Not String.IsNullOrEmpty(sSearchTerm) Then
                    sSql = sSql & "and upper(a.NSC_DESC) like '%" & sSearchTerm.ToUpper.Replace("'", "''") & "%' "
                End If
                sSql = sSql & "and C.us_code='" & sUserCode.Replace("'", "''") & "'   "
                ' Only outlet assignments made for the 'NS' module count; assignments of the same
                ' outlet under other modules are ignored.
                sSql = sSql & "and c.ouc_cmodule='NS' "
                sSql = sSql & " order by A.NSC_DESC )  where  RowNumber between " & PageNumber * ListCount + 1 & "   and " & PageNumber * ListCount + ListCount
            End If
            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            SqlConnection.Close()
            Return objDataTable
        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return objDataTable
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will return Department list
    ''' </summary>
    ''' <param name="sUserCode"></param>
    ''' <param name="sUserType"></param>
    ''' <param name="sHospitalCode"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDepartmentList(sUserCode As String, sUserType As String, sHospitalCode As String, Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1, Optional sSearchTerm As String = "") As DataTable
        ' Returns one page of departments that are active and flagged for consultation, ordered by
        ' description and optionally filtered by an upper-cased substring of DPC_DESC.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            ' Zero-based paging: page 2 with ListCount 25 gives Rownumber 26 to 50.
            PageNumber = PageNumber - 1
            sSql = " Select * from ( "
            sSql = sSql & "Select A.DPC_DESC,a.DP_CODE,   "
            sSql = sSql & "row_number() over(order by A.DPC_DESC ) Rownumber   "
            sSql = sSql & "from department A  "
            sSql = sSql & "where  A.DPC_STATUS='Y'   "    'DEPARTMENT STATUS
            ' Departments not flagged for consultation are left out even when active.
            sSql = sSql & " AND  A.DPC_CONSULT ='Y'   "
            If Not String.IsNullOrEmpty(sSearchTerm) Then
                sSql = sSql & "and upper(a.DPC_DESC) like '%" & sSearchTerm.ToUpper.Replace("'", "''") & "%' "
            End If
            sSql = sSql & " order by A.DPC_DESC )  where  RowNumber between " & PageNumber * ListCount + 1 & "   and " & PageNumber * ListCount + ListCount
            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            SqlConnection.Close()
            Return objDataTable
        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return objDataTable
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will retrun Pattype list
    ''' </summary>
    ''' <param name="sUserCode"></param>
    ''' <param name="sUserType"></param>
    ''' <param name="sHospitalCode"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPatientTypeList(sUserCode As String, sUserType As String, sHospitalCode As String, Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1, Optional sSearchTerm As String = "") As DataTable
        ' Returns one page of active patient types (PTC_STATUS 'Y') from pattype, ordered by
        ' description, optionally filtered by an upper-cased substring of PTC_DESC.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            ' Zero-based page: page 1 gives rows 1 to ListCount, and page 4 of 10 gives 31 to 40.
            PageNumber = PageNumber - 1
            sSql = " Select * from ( "
            sSql = sSql & "Select A.PTC_DESC,a.PT_CODE,   "
            sSql = sSql & "row_number() over(order by A.PTC_DESC ) Rownumber   "
            sSql = sSql & "from pattype A  "
            sSql = sSql & "where  A.PTC_STATUS='Y'   "
            If Not String.IsNullOrEmpty(sSearchTerm) Then
                sSql = sSql & "and upper(a.PTC_DESC) like '%" & sSearchTerm.ToUpper.Replace("'", "''") & "%' "
            End If
            sSql = sSql & " order by A.PTC_DESC )  where  RowNumber between " & PageNumber * ListCount + 1 & "   and " & PageNumber * ListCount + ListCount
            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            SqlConnection.Close()
            Return objDataTable
        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return objDataTable
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will retun Menu details
    ''' </summary>
    ''' <param name="ModuleCode"></param>
    ''' <param name="UserCode"></param>
    ''' <param name="HospitalCode"></param>
    ''' <param name="LoginType"></param>
    ''' <param name="MenuType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAppMenu(ModuleCode As String, UserCode As String, HospitalCode As String, LoginType As String, Optional MenuType As String = "", Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1, Optional sSearchTerm As String = "") As DataTable
        ' Runs two commands on one connection. First it reads whether the installation is a
        ' central hospital; then it builds the paged menu query, whose rights filter depends on
        ' that answer. Rows come from WebMenu joined to submenu for ModuleCode and to webrights on
        ' module and submenu id. They are ordered by group order, group id, item order and name.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sHoCentral As String
        Dim sSql As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            ' Zero-based page, so page 1 of 100 gives rows 1 to 100 and page 2 gives 101 to 200.
            PageNumber = PageNumber - 1
            sSql = "Select NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM HOSPITAL "
            SqlCommand.CommandText = sSql
            ' ExecuteScalar takes the first column of the first HOSPITAL row, and nvl turns a
            ' missing flag into 'N'.
            sHoCentral = SqlCommand.ExecuteScalar
            sSql = " Select * from ( "
            ' Replace swaps the literal token [MISURL] inside the stored menu URL for the Hospital
            ' row's HOC_HMSSPATH, so stored URLs are completed with that base path at query time.
            sSql = sSql & " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,Replace(nvl(a.cmenu_url,''),'[MISURL]',HOC_HMSSPATH) MenuURL, "
            ' ReportCode is the constant -1 for every menu row, and WMC_TOOLBUTTON defaults to 'N'
            ' when unset.
            sSql = sSql & " b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode, NVL(CMENU_UNIQUEID,'') CMENU_UNIQUEID,nvl(WMC_TOOLBUTTON,'N') WMC_TOOLBUTTON,  "
            sSql = sSql & " row_number() over(order by b.Nmenu_order,b.Nmain_menu,a.Nmenu_order,A.NSUBMENU_NAME ) Rownumber  from  "
            sSql = sSql & " WebMenu A,submenu B,Hospital,webrights D where A.CMODULE=B.CMODULE "
            ' MenuType is trimmed first, so a value made only of spaces adds no filter; the search
            ' term is handled the same way.
            If MenuType.Trim.Length > 0 Then
                sSql = sSql & " AND B.CMENU_TYPE='" & MenuType.Trim.Replace("'", "''") & "' "
            End If
            If sSearchTerm.Trim.Length > 0 Then
                sSql = sSql & " AND upper(A.NSUBMENU_NAME) like '%" & sSearchTerm.Trim.ToUpper.Replace("'", "''") & "%' "
            End If
            sSql = sSql & " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE='" & ModuleCode.Replace("'", "''") & "' "
            sSql = sSql & " And A.CMODULE = D.CMODULE and A.NSUBMENU_ID= D.NSUBMENU_ID  "
            ' A non-central installation takes the rights group from the user's own users.GRP_KEY,
            ' using 99999 when it is null. A central one takes the groups the user holds in
            ' userclinics for HospitalCode, so menu rights can differ from one hospital to
            ' another.
            If sHoCentral = "N" Then
                sSql = sSql & " and  D.GRP_KEY in (Select nvl(GRP_KEY,99999) from users where us_code='" & UserCode.Replace("'", "''") & "')"
            Else
                sSql = sSql & " and  D.GRP_KEY in ( Select GRP_KEY from userclinics where us_code='" & UserCode.Replace("'", "''") & "' and MH_CODE='" & HospitalCode.Replace("'", "''") & "')"
            End If
            sSql = sSql & "  order by b.Nmenu_order,b.Nmain_menu,a.Nmenu_order,A.NSUBMENU_NAME "
            sSql = sSql & " ) where  RowNumber between " & PageNumber * ListCount + 1 & "   and " & PageNumber * ListCount + ListCount
            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            SqlConnection.Close()
            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return objDataTable
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will retrun Inpatient list
    ''' </summary>
    ''' <param name="sUserCode"></param>
    ''' <param name="sHospitalCode"></param>
    ''' <param name="sDoCodes"></param>
    ''' <param name="sNsCodes"></param>
    ''' <param name="sDpCodes"></param>
    ''' <param name="sPtCodes"></param>
    ''' <param name="sPatientID"></param>
    ''' <param name="sPatientName"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInpatientList(sUserCode As String, sHospitalCode As String, Optional sDoCodes As String = "", Optional sNsCodes As String = "", Optional sDpCodes As String = "", Optional sPtCodes As String = "", Optional sPatientID As String = "", Optional sPatientName As String = "", Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1, Optional sSearchTerm As String = "", Optional sGroupBy As String = "", Optional sOrderBy As String = "", Optional Dishours As Integer = 0, Optional refPatient As Boolean = False, Optional admitPatient As Boolean = False, Optional dischargedPatient As Boolean = False, Optional InsCode As String = "") As DataTable
        ' Builds one inpatient list from up to three UNION ALL branches chosen by the flags.
        ' admitPatient and dischargedPatient select admissions of the doctors linked to sUserCode.
        ' refPatient adds patients transferred to the filter doctors, plus patients with open
        ' cross visits. Every branch returns the same columns in the same order, which is why
        ' placeholders such as NULL TRD_DATE or '' CV_SLNO appear. The union is then numbered by
        ' the chosen group and order columns and paged.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""

        sClinicalUser = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            ' GetClinicalUser returns a prefix that is written verbatim in front of the clinical
            ' table names IPPATIENTCONSULT and ippatientrounds, with nothing inserted between
            ' them.
            sClinicalUser = UConfig.GetClinicalUser
            Dim sOracleVersion As String = UConfig.GetOracleVersion
            If Not String.IsNullOrEmpty(sNsCodes) = True Then
                ' Comma lists become quoted IN lists: quotes are doubled first, then each comma
                ' becomes ','. For NS1,NS2 the value becomes NS1','NS2, which the IN ('...') below
                ' wraps into ('NS1','NS2'). Doctor, department, patient type and insurance codes
                ' are treated the same way.
                sNsCodes = sNsCodes.Replace("'", "''").Replace(",", "','")
            End If
            If Not String.IsNullOrEmpty(sDoCodes) = True Then
                sDoCodes = sDoCodes.Replace("'", "''").Replace(",", "','")
            End If
            If Not String.IsNullOrEmpty(sDpCodes) = True Then
                sDpCodes = sDpCodes.Replace("'", "''").Replace(",", "','")
            End If
            If Not String.IsNullOrEmpty(sPtCodes) = True Then
                sPtCodes = sPtCodes.Replace("'", "''").Replace(",", "','")
            End If
            If Not String.IsNullOrEmpty(InsCode) = True Then
                InsCode = InsCode.Replace("'", "''").Replace(",", "','")
            End If
            If Not String.IsNullOrEmpty(sPatientID) Then
                Dim PatientDBLayer As New PatientDAL
                ' The raw patient id is passed through PatientDAL.PatientNumberConvert, together
                ' with the hospital code, before it is compared with IPADMISS.PT_NO.
                sPatientID = PatientDBLayer.PatientNumberConvert(sPatientID, sHospitalCode)
            End If
            ' Nothing is replaced by an empty string so that the ToLower calls in the Select Case
            ' statements below do not fail on a null reference.
            If String.IsNullOrEmpty(sGroupBy) = True Then
                sGroupBy = ""
            End If
            If String.IsNullOrEmpty(sOrderBy) = True Then
                sOrderBy = ""
            End If
            Dim strGroupBy, strOrderBy As String
            strGroupBy = ""
            ' The grouping column is placed in front of the sort columns, so rows of one doctor,
            ' department, station or patient type stay together. An unknown value groups nothing.
            Select Case sGroupBy.ToLower
                Case "doctor"
                    strGroupBy = "Doc_Name,"
                Case "department"
                    strGroupBy = "DPC_DESC,"
                Case "ns"
                    strGroupBy = "Nurstation,"
                Case "patienttype"
                    strGroupBy = "PTC_DESC,"
                Case Else
                    strGroupBy = ""
            End Select

            ' Any value other than 'patientname' sorts by admission date, then name. For example,
            ' sGroupBy 'ns' with sOrderBy 'patientname' gives 'Nurstation,ptname,IPD_DATE'.
            Select Case sOrderBy.ToLower
                Case "admitdate"
                    strOrderBy = strGroupBy & "IPD_DATE,ptname"
                Case "patientname"
                    strOrderBy = strGroupBy & "ptname,IPD_DATE"
                Case Else
                    strOrderBy = strGroupBy & "IPD_DATE,ptname"
            End Select
            ' The outer SELECT numbers the rows of the whole union U by strOrderBy. It can only
            ' use the aliases every branch exposes: ptname, IPD_DATE, Doc_Name, DPC_DESC,
            ' Nurstation and PTC_DESC.
            sSql = "Select * from (Select row_number() over( order by " & strOrderBy & " ) RowNumber, U.* from ("
            If admitPatient = True Or dischargedPatient = True Then
                sSql &= "SELECT IPADMISS.ip_no, "
                sSql &= "       IPADMISS.pt_no, "
                sSql &= "       IPADMISS.do_code Docode, "
                sSql &= "       IPADMISS.IPD_DATE, "
                sSql &= "       INITCAP (IPADMISS.ptc_ptname) ptname, "
                sSql &= "       NURSTATION.nsc_alias,NURSTATION.ns_code, "
                sSql &= "       IPADMISS.PTN_YEARAGE, "
                sSql &= "       IPADMISS.ptn_monthage, "
                sSql &= "       IPADMISS.ptn_dayage, "
                sSql &= "       IPADMISS.PTC_SEX, "
                sSql &= "       IPADMISS.PTD_DOB, "
                sSql &= "       bed.BDC_NO, "
                sSql &= "       ADMNREASON.rsc_desc, "
                sSql &= "       INITCAP (salutation.sac_alias) sac_alias, "
                sSql &= "       ipadmiss.ipc_status, "
                sSql &= "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
                sSql &= "       ipadmiss.PTC_CARETYPE, "
                sSql &= "       NULL TRD_DATE, "
                sSql &= "       '' cvc_close, "
                sSql &= "       '' CV_SLNO, "
                sSql &= "       '' TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "
                ' OTHDIAGNOSIS is the trimmed diagnosis of the latest consult (highest opn_key)
                ' that has one, for this doctor, patient and admission; VSC_SLNO is matched
                ' against the admission number.
                sSql &= "        ( Select trim(DIAGNOSIS) From " & sClinicalUser & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & sClinicalUser & "IPPATIENTCONSULT where DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no and DIAGNOSIS is not null)) OTHDIAGNOSIS, "

                ' RoundsCnt counts today's rounds for this doctor, patient and admission, from
                ' trunc(SYSDATE) up to 23:59:59 of the database date.
                sSql &= "        (select count(OPN_KEY) RoundsCnt from " & sClinicalUser & "ippatientrounds where vsd_date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')  and DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no) RoundsCnt,Doc_Name, "
                ' InfectStatus is 'CN' when the patient's CN status is 'Y', otherwise 'VL' when
                ' the VL status is 'Y', otherwise 'N' when the VL status is 'N' or absent. Each
                ' lookup is a scalar subquery, so it expects at most one pat_dis_status row per
                ' patient and type.
                sSql &= " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
                sSql &= "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  "
                sSql &= " nvl(patient.ptc_pttype,'NO') pttype, "
                sSql &= "       IPADMISS.IPC_OPERSTATUS as OprStatus,"
                sSql &= "       NURSTATION.Nsc_Desc Nurstation,"
                sSql &= "       nvl(IPADMISS.IPC_DICREQSTATUS,'N') IPC_DICREQSTATUS,"
                sSql &= "       nvl(PATIENT.PTC_SCANNED,'N') PTC_SCANNED,"
                sSql &= "       nvl(IPC_DISSUMSTATUS,'N') Dissumstatus,"
                sSql &= "       department.dp_code,department.DPC_DESC,"
                sSql &= "       pattype.pt_code,pattype.PTC_DESC,doctor.doc_qual DocQualification"
                sSql &= "  FROM IPADMISS, "
                sSql &= "       ADMNREASON, "
                sSql &= "       NURSTATION, "
                sSql &= "       bed, "
                sSql &= "       salutation, "
                sSql &= "       Patient, "
                sSql &= "       Doctor, "
                sSql &= "       speciality, "
                sSql &= "       department, "
                sSql &= "       pattype "
                sSql &= " WHERE IPADMISS.PT_NO = PATIENT.PT_NO "
                ' Only admissions under doctors linked to sUserCode in userdrlink as type 'D'
                ' count. A link with no UDC_OPIP value is treated as inpatient ('I').
                sSql &= "       AND IPADMISS.do_code in ( Select do_code from userdrlink where us_type='D' and us_code='" & sUserCode.Replace("'", "''") & "' and nvl(UDC_OPIP,'I')='I') "


                ' Explicit doctor codes narrow the linked doctors further; a code not linked to
                ' the user still yields nothing.
                If Not String.IsNullOrEmpty(sDoCodes) = True Then
                    sSql &= "   AND IPADMISS.do_code in ('" & sDoCodes & "') "
                End If
                sSql &= "       AND IPADMISS.do_code = Doctor.do_code "
                sSql &= "       AND Doctor.sp_code = speciality.sp_code "
                sSql &= "       AND speciality.dp_code = department.dp_code "
                sSql &= "       AND patient.pt_code = pattype.pt_code "
                ' NVL(PTC_PTFLAG,'N') = 'N' keeps patients whose flag is unset or 'N'.
                sSql &= "     AND NVL(patient.PTC_PTFLAG,'N') = 'N' "
                ' An admission with no discharge date counts as current through NVL to SYSDATE,
                ' while one discharged before today's midnight is left out. The date is written in
                ' invariant culture as dd/MM/yyyy, so TO_DATE reads it the same whatever the web
                ' server's culture.
                sSql &= "       AND NVL (IPD_DISC, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
                sSql &= "       AND ipadmiss.bd_code = bed.bd_code "
                sSql &= "       AND bed.ns_code = NURSTATION.ns_code "
                sSql &= "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
                sSql &= "       AND ipadmiss.sa_code = salutation.sa_code "
                ' This branch always filters on sHospitalCode; the two referral branches prefer
                ' the session's hoCode when one is set.
                sSql &= "       AND ipadmiss.IPC_MHCODE='" & sHospitalCode.Replace("'", "''") & "' "
                If Not String.IsNullOrEmpty(sNsCodes) = True Then
                    sSql &= "   And NURSTATION.ns_code in ('" & sNsCodes & "') "
                End If
                If Not String.IsNullOrEmpty(sDpCodes) = True Then
                    sSql &= "   And speciality.dp_code in ('" & sDpCodes & "') "
                End If
                If Not String.IsNullOrEmpty(sPtCodes) = True Then
                    sSql &= "   And Patient.pt_code in ('" & sPtCodes & "') "
                End If
                If Not String.IsNullOrEmpty(sPatientID) Then
                    sSql &= "   And IPADMISS.PT_NO='" & sPatientID.Replace("'", "''") & "' "
                End If
                If Not String.IsNullOrEmpty(sPatientName) Then
                    ' The name filter lower-cases both the stored name and the argument and
                    ' matches a substring.
                    sSql &= "   And lower(IPADMISS.ptc_ptname) like '%" & sPatientName.Replace("'", "''").ToLower & "%' "
                End If
                If Not String.IsNullOrEmpty(sSearchTerm) Then
                    ' sSearchTerm matches name and patient number at once, because the searched
                    ' text is ptc_ptname||'~'||PT_NO. A term that begins with '~' can therefore
                    ' only match the start of a number.
                    sSql &= "   And lower(IPADMISS.ptc_ptname ||'~'||IPADMISS.PT_NO )  like '%" & sSearchTerm.Replace("'", "''").ToLower & "%' "
                End If

                ' With both flags set, the condition is true for every row, so status does not
                ' restrict. admitPatient alone keeps rows whose ipc_status is null;
                ' dischargedPatient alone keeps rows that have a status.
                If admitPatient = True And dischargedPatient = True Then
                    sSql = sSql & " AND (ipadmiss.ipc_status is null OR ipadmiss.ipc_status is not null) "
                ElseIf admitPatient = True Then
                    sSql = sSql & " AND ipadmiss.ipc_status is null "
                ElseIf dischargedPatient = True Then
                    sSql = sSql & " AND ipadmiss.ipc_status is not null "
                End If
                If Not String.IsNullOrEmpty(InsCode) = True Then
                    sSql &= "   AND ipadmiss.INS_SLNO IN ('" & InsCode & "') "
                End If
            End If
            ' UNION ALL is written only when both the first branch and the referral branches are
            ' present, so a lone branch stays a plain SELECT.
            If refPatient = True And (admitPatient = True Or dischargedPatient = True) Then
                sSql = sSql & "UNION ALL "
            End If
            If refPatient = True Then
                ' Referred patients are admissions whose ip_no appears in transferdoc. Doc_Name
                ' and the department come from the transfer doctor tr_crdocode, while Docode stays
                ' the IPADMISS.do_code of the admission, and TRD_DATE is read from transferdoc
                ' instead of being NULL.
                sSql &= "SELECT IPADMISS.ip_no, "
                sSql &= "       IPADMISS.pt_no, "
                sSql &= "       IPADMISS.do_code Docode, "
                sSql &= "       IPADMISS.IPD_DATE, "
                sSql &= "       INITCAP (IPADMISS.ptc_ptname) ptname, "
                sSql &= "       NURSTATION.nsc_alias,NURSTATION.ns_code, "
                sSql &= "       IPADMISS.PTN_YEARAGE, "
                sSql &= "       IPADMISS.ptn_monthage, "
                sSql &= "       IPADMISS.ptn_dayage, "
                sSql &= "       IPADMISS.PTC_SEX, "
                sSql &= "       IPADMISS.PTD_DOB, "
                sSql &= "       bed.BDC_NO, "
                sSql &= "       ADMNREASON.rsc_desc, "
                sSql &= "       INITCAP (salutation.sac_alias) sac_alias, "
                sSql &= "       ipadmiss.ipc_status, "
                sSql &= "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
                sSql &= "       ipadmiss.PTC_CARETYPE, "
                sSql &= "       TRD_DATE, "
                sSql &= "       '' cvc_close, "
                sSql &= "       '' CV_SLNO, "
                sSql &= "       '' TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "
                sSql &= "        ( Select trim(DIAGNOSIS) From " & sClinicalUser & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & sClinicalUser & "IPPATIENTCONSULT where DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no and DIAGNOSIS is not null)) OTHDIAGNOSIS, "


                sSql &= "        (select count(OPN_KEY) RoundsCnt from " & sClinicalUser & "ippatientrounds where vsd_date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')  and DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no) RoundsCnt,Doc_Name, "
                sSql &= " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
                sSql &= "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  "
                sSql &= " nvl(patient.ptc_pttype,'NO') pttype, "
                sSql &= "       IPADMISS.IPC_OPERSTATUS as OprStatus,"
                sSql &= "       NURSTATION.Nsc_Desc Nurstation,"
                sSql &= "       nvl(IPADMISS.IPC_DICREQSTATUS,'N') IPC_DICREQSTATUS,"
                sSql &= "       nvl(PATIENT.PTC_SCANNED,'N') PTC_SCANNED,"
                sSql &= "       nvl(IPC_DISSUMSTATUS,'N') Dissumstatus,"
                sSql &= "       department.dp_code,department.DPC_DESC,"
                sSql &= "       pattype.pt_code,pattype.PTC_DESC,doctor.doc_qual DocQualification"
                sSql &= "  FROM IPADMISS, "
                sSql &= "       ADMNREASON, "
                sSql &= "       NURSTATION, "
                sSql &= "       bed, "
                sSql &= "       salutation, "
                sSql &= "       transferdoc, "
                sSql &= "       Patient, "
                sSql &= "       department, "
                sSql &= "       Speciality, "
                sSql &= "       pattype, "
                sSql &= "       Doctor "
                sSql &= " WHERE  IPADMISS.PT_NO = PATIENT.PT_NO "
                If Not String.IsNullOrEmpty(sDoCodes) = True Then
                    ' This branch has no userdrlink condition, so without sDoCodes every transfer
                    ' in the hospital qualifies.
                    sSql &= "       AND transferdoc.tr_crdocode in ('" & sDoCodes & "') "
                End If
                sSql &= "       AND  transferdoc.tr_crdocode = Doctor.do_code "
                ' With Dishours set, transfers whose TRD_DATE is null or within the last Dishours
                ' hours are kept. For example, Dishours 6 at 14:30 gives a cutoff of 08:30 the
                ' same day, written as dd/MM/yyyy hh:mm:ss tt in invariant culture and read back
                ' with the Oracle mask 'dd/MM/yyyy hh:mi:ss am'. Zero falls back to today's
                ' midnight.
                If Dishours <> 0 Then
                    sSql &= "       AND NVL (TRD_DATE, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
                Else
                    sSql &= "       AND NVL (TRD_DATE, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
                End If
                sSql &= "        AND Doctor.sp_code = speciality.sp_code "
                sSql &= "        AND speciality.dp_code = department.dp_code "
                sSql &= "       AND ipadmiss.bd_code = bed.bd_code "
                sSql &= "       AND bed.ns_code = NURSTATION.ns_code "
                sSql &= "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
                sSql &= "       AND ipadmiss.sa_code = salutation.sa_code "
                sSql &= "       AND ipadmiss.ip_no = transferdoc.ip_no "
                sSql &= "         AND patient.pt_code = pattype.pt_code "
                sSql &= "     AND NVL(patient.PTC_PTFLAG,'N') = 'N' "
                ' A hospital code stored in the ASP.NET session takes precedence over
                ' sHospitalCode here and in the cross-visit branch.
                If Not HttpContext.Current.Session.Item("hoCode") Is Nothing Then
                    sSql &= "       AND ipadmiss.IPC_MHCODE='" & HttpContext.Current.Session.Item("hoCode") & "' "
                Else
                    sSql &= "       AND ipadmiss.IPC_MHCODE='" & sHospitalCode.Replace("'", "''") & "' "
                End If
                ' The station list was already expanded into quoted form at the top, so it is
                ' inserted here without further escaping.
                If sNsCodes <> "" Then
                    sSql &= "      And NURSTATION.ns_code in ('" & sNsCodes & "') "
                End If
                If Not String.IsNullOrEmpty(sSearchTerm) Then
                    sSql &= "   And lower(IPADMISS.ptc_ptname ||'~'||IPADMISS.PT_NO )  like '%" & sSearchTerm.Replace("'", "''").ToLower & "%' "
                End If
                If admitPatient = True And dischargedPatient = True Then
                    sSql = sSql & " AND (ipadmiss.ipc_status is null OR ipadmiss.ipc_status is not null) "
                ElseIf admitPatient = True Then
                    sSql = sSql & " AND ipadmiss.ipc_status is null "
                ElseIf dischargedPatient = True Then
                    sSql = sSql & " AND ipadmiss.ipc_status is not null "
                End If
                If Not String.IsNullOrEmpty(InsCode) = True Then
                    sSql &= "   AND ipadmiss.INS_SLNO IN ('" & InsCode & "') "
                End If
                ' CROSSVISIT'S PATIENT
                sSql = sSql & "UNION ALL "
                ' Cross-visit patients: admissions that have a PATCROSSVISIT row. The cross-visit
                ' doctor (PATCROSSVISIT.DO_CODE) supplies Doc_Name and the department, and ip_no,
                ' CV_SLNO and cvc_close (defaulting to 'N') come from the cross visit. This branch
                ' is always added whenever refPatient is set.
                sSql &= "SELECT PATCROSSVISIT.ip_no, "
                sSql &= "       IPADMISS.pt_no, "
                sSql &= "       IPADMISS.do_code Docode, "
                sSql &= "       IPADMISS.IPD_DATE, "
                sSql &= "       INITCAP (IPADMISS.ptc_ptname) ptname, "
                sSql &= "       NURSTATION.nsc_alias,NURSTATION.ns_code, "
                sSql &= "       IPADMISS.PTN_YEARAGE, "
                sSql &= "       IPADMISS.ptn_monthage, "
                sSql &= "       IPADMISS.ptn_dayage, "
                sSql &= "       IPADMISS.PTC_SEX, "
                sSql &= "       IPADMISS.PTD_DOB, "
                sSql &= "       bed.BDC_NO, "
                sSql &= "       ADMNREASON.rsc_desc, "
                sSql &= "       INITCAP (salutation.sac_alias) sac_alias, "
                sSql &= "       ipadmiss.ipc_status, "
                sSql &= "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
                sSql &= "       ipadmiss.PTC_CARETYPE, "
                sSql &= "      NULL TRD_DATE, "
                sSql &= "       NVL (cvc_close, 'N') cvc_close, "
                sSql &= "       PATCROSSVISIT.CV_SLNO, "
                sSql &= "       '' TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "
                sSql &= "        ( Select trim(DIAGNOSIS) From " & sClinicalUser & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & sClinicalUser & "IPPATIENTCONSULT where DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no and DIAGNOSIS is not null)) OTHDIAGNOSIS, "

                sSql &= "        (select count(OPN_KEY) RoundsCnt from " & sClinicalUser & "ippatientrounds where vsd_date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')  and DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no) RoundsCnt,Doc_Name, "
                sSql &= " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
                sSql &= "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus,  "
                sSql &= " nvl(patient.ptc_pttype,'NO') pttype, "
                sSql &= "       IPADMISS.IPC_OPERSTATUS as OprStatus,"
                sSql &= "       NURSTATION.Nsc_Desc Nurstation,"
                sSql &= "       nvl(IPADMISS.IPC_DICREQSTATUS,'N') IPC_DICREQSTATUS,"
                sSql &= "       nvl(PATIENT.PTC_SCANNED,'N') PTC_SCANNED,"
                sSql &= "       nvl(IPC_DISSUMSTATUS,'N') Dissumstatus,"
                sSql &= "       department.dp_code,department.DPC_DESC,"
                sSql &= "       pattype.pt_code,pattype.PTC_DESC,doctor.doc_qual DocQualification"
                sSql &= "  FROM IPADMISS, "
                sSql &= "       PATCROSSVISIT, "
                sSql &= "       Salutation, "
                sSql &= "       bed, "
                sSql &= "       ADMNREASON, "
                sSql &= "       NURSTATION, "
                sSql &= "       Patient, "
                sSql &= "       department, "
                sSql &= "       Speciality, "
                sSql &= "       pattype, "
                sSql &= "       Doctor "
                ' Cross-visit rows are tied to their admission through IP_NO; patient, salutation,
                ' bed, station and admission reason are then reached through IPADMISS as in the
                ' other branches.
                sSql &= " WHERE     IPADMISS.IP_NO = PATCROSSVISIT.IP_NO "
                sSql &= "         AND patient.pt_code = pattype.pt_code "
                sSql &= "       AND IPADMISS.PT_NO = PATIENT.PT_NO "
                sSql &= "       AND  PATCROSSVISIT.DO_CODE = Doctor.do_code "
                sSql &= "       AND IPADMISS.SA_CODE = SALUTATION.SA_CODE "
                If Not String.IsNullOrEmpty(sDoCodes) = True Then
                    sSql &= "       AND PATCROSSVISIT.DO_CODE in ('" & sDoCodes & "') "
                End If
                sSql &= "       AND ipadmiss.bd_code = bed.bd_code "
                sSql &= "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
                sSql &= "       AND bed.ns_code = NURSTATION.ns_code "
                sSql &= "        AND Doctor.sp_code = speciality.sp_code "
                sSql &= "        AND speciality.dp_code = department.dp_code "
                sSql &= "     AND NVL(Patient.PTC_PTFLAG,'N') = 'N' "
                If sNsCodes <> "" Then
                    sSql &= "      And NURSTATION.ns_code in ('" & sNsCodes & "') "
                End If
                ' A closed cross visit is kept only if CVD_CLOSEDDATE falls after the cutoff,
                ' while an open one (null date) always passes through NVL to SYSDATE.
                If Dishours <> 0 Then
                    sSql &= "       AND NVL (CVD_CLOSEDDATE, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
                Else
                    sSql &= "       AND NVL (CVD_CLOSEDDATE, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
                End If
                ' The discharge date gets the same cutoff. For an Integer argument Val(Dishours)
                ' equals Dishours, so this test agrees with the one above.
                If Val(Dishours) <> 0 Then
                    sSql &= "       AND NVL (ipadmiss.IPD_DISC, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-Dishours).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
                Else
                    sSql &= "       AND NVL (ipadmiss.IPD_DISC, SYSDATE) >= TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
                End If
                ' Cross visits with status 'C' are dropped, and a missing status counts as 'P'.
                ' CV_DATE must be no later than the end of today, so visits set for a later day
                ' are left out. Only inpatient cross visits (cvc_IPOP 'I') are used.
                sSql &= "       AND NVL (PATCROSSVISIT.CV_STATUS, 'P') != 'C' "
                sSql &= "       AND NVL (CV_DATE, SYSDATE) <= "
                sSql &= "               TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sSql &= "       AND cvc_IPOP = 'I' "
                If Not HttpContext.Current.Session.Item("hoCode") Is Nothing Then
                    sSql &= "       AND ipadmiss.IPC_MHCODE='" & HttpContext.Current.Session.Item("hoCode") & "' "
                Else
                    sSql &= "       AND ipadmiss.IPC_MHCODE='" & sHospitalCode.Replace("'", "''") & "' "
                End If
                If Not String.IsNullOrEmpty(sSearchTerm) Then
                    sSql &= "   And lower(IPADMISS.ptc_ptname ||'~'||IPADMISS.PT_NO )  like '%" & sSearchTerm.Replace("'", "''").ToLower & "%' "
                End If
                If Not String.IsNullOrEmpty(InsCode) = True Then
                    sSql &= "   AND ipadmiss.INS_SLNO IN ('" & InsCode & "') "
                End If
            End If
            sSql = sSql & " ) U )"
            ' Passing -1 for both ListCount and PageNumber returns every row. Otherwise PageNumber
            ' is one-based and was not decremented, so page 3 of 25 gives (3-1)*25+1 = 51 to 75.
            If ListCount = -1 And PageNumber = -1 Then
                sSql = sSql & " "
            Else
                sSql = sSql & "  where  RowNumber between " & (PageNumber - 1) * ListCount + 1 & "   and " & PageNumber * ListCount

            End If
            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            SqlConnection.Close()

            Return objDataTable
        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return objDataTable
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' This Method will retrun NurseNotes List
    ''' </summary>
    ''' <param name="HospitalCode"></param>
    ''' <param name="IpNo"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNurseNotes(HospitalCode As String, IpNo As String, Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1, Optional sSearchTerm As String = "") As DataTable
        ' Returns one page of nursing notes for IpNo, newest first by NTD_DATE. The dates are also
        ' returned as formatted text (full timestamp, entry date only, note time only) next to the
        ' raw NTD_DATE and DENT_DATE columns.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sSql = "Select * from ("
            sSql = sSql & "SELECT ROW_NUMBER() OVER (ORDER BY NTD_DATE DESC) AS RowNumber, TO_CHAR(NTD_Date,'dd/MM/yyyy HH12:MI:SS AM') AS NursingNote_Date,NTD_DATE,"
            ' PrecAlert defaults to 'N' when NTC_ALERT is unset.
            sSql = sSql & "NTC_DESC AS Nursing_Note,NT_SLNO AS ReqNo,TO_CHAR(DENT_DATE,'dd/MM/yyyy') As EntryDate,TO_CHAR(NTD_Date,'HH12:MI AM') as NursingNote_Time,DENT_DATE,nvl(NTC_ALERT,'N') AS PrecAlert, "
            sSql = sSql & "EM_Code AS UseCode,USERS.USC_NAME AS UseName,NTC_ACTIONPLAN AS Planof_Action,ip_no "
            sSql = sSql & " FROM PATNURSNOTES,USERS "
            sSql = sSql & " WHERE IP_NO='" & IpNo.Replace("'", "''") & "' "
            If Not String.IsNullOrEmpty(sSearchTerm) Then
                sSql = sSql & " And lower(NTC_DESC) like '%" & sSearchTerm.Replace("'", "''").ToLower & "%' "
            End If
            ' USERS.US_CODE(+) makes the user an outer join, so a note whose EM_Code has no user
            ' row still appears, with a null UseName.
            sSql = sSql & " AND PATNURSNOTES.EM_Code=USERS.US_CODE(+) ORDER BY NTD_DATE DESC"
            ' Paging here is one-based: page 1 of 100 keeps rows 1 to 100, and page 2 keeps 101 to
            ' 200.
            sSql = sSql & " ) where  RowNumber between " & (PageNumber - 1) * ListCount + 1 & "   and " & PageNumber * ListCount
            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            SqlConnection.Close()
            Return objDataTable
        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return objDataTable
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will return ProgressNotes List
    ''' </summary>
    ''' <param name="HospitalCode"></param>
    ''' <param name="IpNo"></param>
    ''' <param name="NoteType"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetProgressNotes(HospitalCode As String, IpNo As String, NoteType As String, Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1, Optional sSearchTerm As String = "") As DataTable
        ' Returns one page of round entries for IpNo and HospitalCode from the clinical-prefixed
        ' IPPATIENTROUNDS table, newest first by ENT_DATE. The entering user and the doctor are
        ' outer-joined, so entries without them still appear.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""
        Dim strsqlCondition As String = ""
        sClinicalUser = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sClinicalUser = UConfig.GetClinicalUser
            ' NoteType maps to a single IRC_NOTETYPE letter: AdmissionNotes gives 'A',
            ' ConsultationNotes 'C' and ProgressNotes 'P'. 'ALL' and any other value leave
            ' strsqlCondition empty, so every note type is returned.
            If NoteType.Trim() = "AdmissionNotes" Then
                strsqlCondition = " AND IRC_NOTETYPE = 'A' "
            ElseIf NoteType.Trim() = "ConsultationNotes" Then
                strsqlCondition = " AND IRC_NOTETYPE = 'C' "
            ElseIf NoteType.Trim() = "ProgressNotes" Then
                strsqlCondition = " AND IRC_NOTETYPE = 'P' "
            ElseIf NoteType.Trim() = "ALL" Then
                strsqlCondition = ""
            End If
            sSql = "Select * from ("
            sSql = sSql & " SELECT ROW_NUMBER() OVER (ORDER BY ENT_DATE DESC) AS RowNumber,TO_CHAR(ENT_DATE,'dd/MM/yyyy HH12:MI:SS AM') AS ProgressNote_Date,ENT_DATE,"
            sSql = sSql & " IRC_PAIN,IRC_SLEEP,IRC_MOTION,IRC_URINE,IRC_DRAINAGE,IRN_DRAINAGEVOL,IRC_DRESSING,IRC_REMARKS ,PT_NO,IP_NO,IRC_DIET,IRN_PAINSCORE ,IRC_NUTRITION,IRC_CAREPLAN,IRC_MHCODE, "
            sSql = sSql & " USERS.US_Code AS UserCode,USERS.USC_NAME AS UserName,IRN_SLNO, "
            sSql = sSql & " DOCTOR.DO_CODE ,DOCTOR.DOC_NAME,DOCTOR.DOC_QUAL, IRC_NOTETYPE,IRC_POSTED,IRC_DESIRED "
            ' The same prefix is repeated in every qualified column reference below, so the table
            ' name and its qualifiers stay identical.
            sSql = sSql & " FROM " & sClinicalUser & "IPPATIENTROUNDS,USERS,DOCTOR "
            sSql = sSql & " WHERE IP_NO='" & IpNo.Replace("'", "''") & "'   "
            sSql = sSql & " And IRC_MHCODE='" & HospitalCode.Replace("'", "''") & "' "
            sSql = sSql & " " & strsqlCondition & " "
            sSql = sSql & " AND " & sClinicalUser & "IPPATIENTROUNDS.US_CODE = USERS.US_CODE(+)  "
            sSql = sSql & " and " & sClinicalUser & "IPPATIENTROUNDS.DO_CODE = DOCTOR.DO_CODE(+) "
            If Not String.IsNullOrEmpty(sSearchTerm) Then
                ' The search is a case-insensitive substring match on the remarks only.
                sSql &= "   And lower(" & sClinicalUser & "IPPATIENTROUNDS.IRC_REMARKS)  like '%" & sSearchTerm.Replace("'", "''").ToLower & "%' "
            End If
            sSql = sSql & " ORDER BY ENT_DATE DESC "
            ' One-based page bounds: page 2 of 50 gives rows 51 to 100.
            sSql = sSql & " ) where  RowNumber between " & (PageNumber - 1) * ListCount + 1 & "   and " & PageNumber * ListCount
            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            SqlConnection.Close()
            Return objDataTable
        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return objDataTable
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will retun ICD List
    ''' </summary>
    ''' <param name="DoCode"></param>
    ''' <param name="IpNo"></param>
    ''' <param name="Favourites"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <param name="sIcdNameFilter"></param>
    ''' <param name="sIcdCodeFilter"></param>
    ''' <param name="ICD_Version"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIcdDescriptionList(DoCode As String, IpNo As String, PtNo As String, Optional Favourites As Boolean = True, Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1, Optional sIcdNameFilter As String = "", Optional sIcdCodeFilter As String = "", Optional ICD_Version As String = "", Optional OPIP As String = "", Optional EntryMode As String = "")
        ' Returns one page of active ICD codes of the hospital's configured ICD version, ordered
        ' by description, with two flags per code. Favourite is 'Y' when DoCode has the code in
        ' dricd. IcdExcluded is 'Y' when the scheme of this visit lists the code in
        ' SCHEMEICDEXCLUSION. The visit is identified by PtNo, IpNo and DoCode, and OPIP and
        ' EntryMode choose which table holds its scheme.
        Dim UConfig As New AppSettings
        Dim objssql As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sTable As String = ""
        Dim sClinicalUser As String = ""
        sClinicalUser = ""
        Try
            objssql.ConnectionString = UConfig.GetConnectionString
            objssql.Open()
            sClinicalUser = UConfig.GetClinicalUser
            objCmd.Connection = objssql
            sSql = "Select * from ("
            sSql &= " Select ROW_NUMBER() OVER (ORDER BY A.ICC_DESC) AS RowNumber ,"
            sSql &= " A.IC_CODE, A.ICC_DESC, A.ICC_ALIAS,A.ICC_REMARK,A.ICC_ORGICDCODE as IccOrgiCdCode,"
            ' For IcdExcluded, the scalar subquery returns the code when an exclusion row exists
            ' for the visit's scheme. nvl turns no row into 'N', and decode then maps 'N' to 'N'
            ' and any code to 'Y'.
            sSql &= " A.ICC_VERSION,decode(B.DO_CODE,null,'N','Y') Favourite,A.IT_CODE,  DECODE( NVL ((SELECT IC_CODE FROM SCHEMEICDEXCLUSION WHERE SCHEMEICDEXCLUSION.IC_CODE=A.IC_CODE AND SC_CODE="
            sSql &= " (select sc_code from"
            ' Scheme source: OP with an EntryMode other than 'Direct' reads visitdetl, OP with
            ' 'Direct' reads VW_TOPUPBILLSDETAILS, and anything else reads ipadmiss.
            If OPIP = "OP" And Not EntryMode = "Direct" Then
                sSql &= " visitdetl "
            ElseIf OPIP = "OP" And EntryMode = "Direct" Then
                sSql &= " VW_TOPUPBILLSDETAILS "
            Else
                sSql &= " ipadmiss "
            End If
            sSql &= "where pt_no='" & PtNo.Replace("'", "''") & "' and"
            ' OP visits are keyed by vsc_slno and all others by ip_no, though both take the value
            ' from IpNo. The sc_code lookup sits inside an equality, so it must find at most one
            ' row for PtNo, the visit and DoCode.
            If OPIP = "OP" Then
                sSql &= "  vsc_slno='" & IpNo.Replace("'", "''") & "'"
            Else
                sSql &= "  ip_no='" & IpNo.Replace("'", "''") & "'"
            End If
            sSql &= " and do_code='" & DoCode.Replace("'", "''") & "') AND ICC_VERSION IN(SELECT HOC_ICD_VERSION FROM Hospital)) ,'N'),'N','N','Y') AS IcdExcluded"
            sSql &= " from icdscodes A, dricd B where "
            ' dricd is outer-joined on code, version and doctor, so codes without a dricd row for
            ' DoCode still appear, with Favourite 'N'.
            sSql &= " A.IC_CODE=B.IC_CODE(+) "
            sSql &= " and A.ICC_VERSION=B.ICC_VERSION(+) "
            sSql &= " and B.DO_CODE(+)='" & DoCode.Replace("'", "''") & "' "
            If sIcdNameFilter.Length > 0 Then

                ' Each space in the name filter starts another LIKE on the description, so every
                ' word must appear, in any order. For example, 'chest pain' becomes
                ' upper(A.ICC_DESC) like '%CHEST%' and upper(A.ICC_DESC) like '%PAIN%', inside one
                ' pair of brackets.
                sSql = sSql & " and  (upper(A.ICC_DESC) like '%" & sIcdNameFilter.ToUpper.Replace("'", "''").Replace(" ", "%' and upper(A.ICC_DESC) like '%") & "%') "
            End If
            If sIcdCodeFilter.Length > 0 Then
                ' The code filter is a prefix match: 'X1' matches X10 and X1.5 but not AX1.
                sSql = sSql & " and upper(A.IC_CODE) like '" & sIcdCodeFilter.ToUpper.Replace("'", "''") & "%'"
            End If
            ' The favourites restriction applies only when DoCode is given; with an empty DoCode
            ' every code is listed even when Favourites is True.
            If Favourites = True And DoCode.Length > 0 Then
                sSql &= " and decode(B.DO_CODE,null,'N','Y')='Y' "
            End If
            If ICD_Version.Length > 0 Then
                ' ICD_Version filters ICC_HOSPICD. That is separate from ICC_VERSION, which must
                ' always match Hospital.HOC_ICD_VERSION below.
                sSql = sSql & " and A.ICC_HOSPICD='" & ICD_Version.Replace("'", "''") & "'"
            End If
            sSql &= " and A.ICC_VERSION in (Select HOC_ICD_VERSION from Hospital)"
            ' Codes with no status are excluded, because nvl maps them to 'N'.
            sSql &= " And Nvl(ICC_STATUS,'N') = 'Y' "
            sSql &= " order by A.ICC_DESC  "
            sSql = sSql & " ) where   RowNumber between " & (PageNumber - 1) * ListCount + 1 & "   and " & PageNumber * ListCount

            objCmd.CommandText = sSql
            Using SqlDataReader = objCmd.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            objssql.Close()

            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' This method returns Nothing on failure, not an empty table, so callers must check
            ' for it.
            Return Nothing
        Finally
            objCmd.Dispose()
            objssql.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' This Method will return Investigation List
    ''' </summary>
    ''' <param name="InvestigationType"></param>
    ''' <param name="DoCode"></param>
    ''' <param name="SchemeCode"></param>
    ''' <param name="RoomCode"></param>
    ''' <param name="Insured"></param>
    ''' <param name="hospitalCode"></param>
    ''' <param name="outletCode"></param>
    ''' <param name="anyWhereSearch"></param>
    ''' <param name="deptWiseProcedure"></param>
    ''' <param name="ConsultType"></param>
    ''' <param name="Favourite"></param>
    ''' <param name="SearchTerm"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInvestigationItems(InvestigationType As String, Optional DoCode As String = "", Optional SchemeCode As String = "", Optional RoomCode As String = "", Optional Insured As Boolean = False, Optional hospitalCode As String = "", Optional outletCode As String = "", Optional anyWhereSearch As String = "", Optional deptWiseProcedure As Boolean = False, Optional ConsultType As String = "I", Optional Favourite As Boolean = True, Optional SearchTerm As String = "", Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1) As DataTable
        ' Returns one page of orderable items ordered by description, combining billable
        ' procedures and procedure templates with UNION ALL under one set of column names.
        ' Procedure rows carry the outlet, CPT code, the scheme IP rate, approval and coverage for
        ' SchemeCode and RoomCode in hospitalCode, and the doctor's favourite data from
        ' drprocedure. Template rows carry summed rates of their detail procedures and
        ' placeholders for procedure-only columns.
        Dim UConfig As New AppSettings
        Dim objssql As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""

        sClinicalUser = ""
        Try
            objssql.ConnectionString = UConfig.GetConnectionString
            objssql.Open()
            sClinicalUser = UConfig.GetClinicalUser
            objCmd.Connection = objssql
            sSql += "  select * from (   "
            ' row_number is computed over the union t ordered by Description, and the outer query
            ' repeats that order, so pages follow the alphabetical list.
            sSql += "  select ROW_NUMBER() OVER (ORDER BY T.Description) AS RowNumber,t.* from ( (  "
            sSql += "  SELECT   PRODESCRIPTION.PD_CODE PDCode,PRODESCRIPTION.PDC_DESC Description  ,PRODESCRIPTION.PDC_ALIAS ALIAS,        "
            sSql += "    PDESC.COUCODE,  PDESC.PDN_RATE ProcRate,  b.bcc_desc Outlet,   b.ou_code OutletCode,     PDESC.CLINICALPROCCODE PROCNAME,"
            sSql += "  nvl(drprocedure.DEFVAL,'N') DefSelect,PDESC.CPT_CODE CPT ,   decode(drprocedure.do_code,null,'N','Y') favourite,   "
            ' A DRRank of 0 or missing becomes 9999, so unranked items carry a higher rank value
            ' than ranked ones.
            sSql += "  drprocedure.DPC_FAVNAME,   DECODE(NVL (DRPROCEDURE.Dr_RANK, 0),0,9999,DRPROCEDURE.Dr_RANK) as DRRank   "
            sSql += "  , PDESC.clinicalproccode as clinicalproccode,PDESC.PDC_REPTYPE REPORTTYPE,nvl(PDESC.PDN_REPEATDURATION,0) Duration,'N' Template, "
            sSql += "   '' CoCode , nvl(PGRP.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl(PGRP.pgc_checklistmandat,'N') pgc_checklistmandat "
            ' iprate is the scheme IP rate minus its discount percent. For example, SCN_IPRATE
            ' 1000 with SCN_DISCOUNTPER 10 gives 1000 - (10*1000)/100 = 900, and missing values
            ' count as 0. Only active scheme rows for RoomCode count, and a row with no SCC_MHCODE
            ' applies to every hospital through the nvl.
            sSql += "   , ( SELECT (nvl(SCN_IPRATE,0) - ( ( nvl(SCN_DISCOUNTPER,0) * NVL (SCN_IPRATE, 0)) / 100))  "
            sSql += "   FROM schemeip  WHERE sc_code = '" & SchemeCode.Replace("'", "''") & "' AND rc_code = '" & RoomCode.Replace("'", "''") & "'  "
            sSql += "    AND schemeip.pd_code =  PRODESCRIPTION.PD_CODE AND nvl(sc_status,'N')='Y' AND NVL(scc_MHCODE,'" & hospitalCode.Replace("'", "''") & "')='" & hospitalCode.Replace("'", "''") & "')iprate "
            ' ipApproved and IpSchemeCovered use the same scheme conditions. The approval flag
            ' defaults to 'N', and IpSchemeCovered holds the procedure code when the scheme covers
            ' it and null otherwise.
            sSql += "  ,( SELECT NVL (SC_APPROVALREQ, 'N') FROM  schemeip WHERE sc_code = '" & SchemeCode.Replace("'", "''") & "' AND rc_code = '" & RoomCode.Replace("'", "''") & "'  "
            sSql += "   AND schemeip.pd_code =  PRODESCRIPTION.PD_CODE AND nvl(sc_status,'N')='Y' AND NVL(scc_MHCODE,'" & hospitalCode.Replace("'", "''") & "')='" & hospitalCode.Replace("'", "''") & "')ipApproved "
            sSql += "    ,( SELECT schemeip.pd_code   FROM schemeip  WHERE sc_code = '" & SchemeCode.Replace("'", "''") & "' AND rc_code = '" & RoomCode.Replace("'", "''") & "' "
            sSql += "    AND schemeip.pd_code =  PRODESCRIPTION.PD_CODE  "
            sSql += "   and nvl(schemeip.sc_status,'N')='Y' AND NVL(scc_MHCODE,'" & hospitalCode.Replace("'", "''") & "')='" & hospitalCode.Replace("'", "''") & "') IpSchemeCovered "
            sSql += "   ,(Select (nvl(PRDESCDETL.PDN_AMOUNT, 0)-(NVL(PRDESCDETL.PDN_DISCAMOUNT,0)))   FROM PRDESCDETL  "
            sSql += "   WHERE RC_CODE = ''  AND PRDESCDETL.PD_CODE= PRODESCRIPTION.PD_CODE AND nvl(PRDESCDETL.PDC_MHCODE,'" & hospitalCode.Replace("'", "''") & "')='" & hospitalCode.Replace("'", "''") & "') PDNRATE "
            sSql += "   , '' SchemeCode,'N' ApprovalRequired,'N' Scheme,0 Rate,'' RCCode  "
            ' Ppc_Code becomes 'code,colour' when the pickup container has a colour, and stays the
            ' bare code otherwise; the container is outer-joined.
            sSql += "   , Decode(Nvl(Pickupcontainers.Ppc_Color,'N'),'N',Prodescription.Ppc_Code,       "
            sSql += "   Prodescription.Ppc_Code || ',' || Pickupcontainers.Ppc_Color) Ppc_Code,   PRODESCRIPTION.PDC_PICKUPBY,   "
            sSql += "   Pickupcontainers.Ppc_Color "
            sSql += "   FROM prodescription, VW_PRODESCRIPTION PDESC,drprocedure,billcounter b,PROGROUP PGRP ,Pickupcontainers "
            ' Department-wise lists need deptprocedure, speciality and doctor in FROM. The
            ' matching join conditions are added further down under the same condition, so the two
            ' blocks must change together.
            If Favourite = False And deptWiseProcedure = True Then
                sSql += "  ,  deptprocedure,SPECIALITY,DOCTOR "
            End If
            sSql += "    WHERE     b.ou_code = PDESC.ou_code "
            sSql += "   AND PRODESCRIPTION.PD_CODE =  PDESC.PD_CODE  "
            sSql += "   And Pickupcontainers.Ppc_Code(+) = Prodescription.Ppc_Code          "
            If Not String.IsNullOrEmpty(outletCode) Then
                sSql += "   and PDESC.OU_CODE ='" & outletCode.Replace("'", "''") & "' "
            End If
            ' drprocedure is outer-joined for this DoCode, so items the doctor has not marked
            ' still appear with favourite 'N' unless Favourite restricts them.
            sSql = sSql & "   AND drprocedure.pd_code(+)= PDESC.pd_code  "
            sSql += "   AND drprocedure.do_code (+)= '" & DoCode.Replace("'", "''") & "'  "
            sSql += "   AND PDESC.pg_code = PGRP.pg_Code     "
            ' 'ALL' keeps every clinical procedure code; any other value must equal
            ' PDESC.CLINICALPROCCODE.
            If InvestigationType <> "ALL" Then
                sSql += " AND PDESC.CLINICALPROCCODE = '" & InvestigationType.Replace("'", "''") & "' "
            End If
            sSql += "  AND PRODESCRIPTION.PDC_STATUS = 'Y'   "
            sSql += "   AND PDESC.PDC_REQINBILLSCRN = 'Y'  "
            If Favourite Then
                sSql += " AND decode(drprocedure.do_code,null,'N','Y')='Y' "
            End If
            ' The search matches the upper-cased concatenation of description, CPT code, the
            ' doctor's favourite name and the alias, so one term can hit any of them.
            If SearchTerm.Length > 0 Then
                If anyWhereSearch = "S" Then
                    sSql += "  AND upper(  "
                    sSql += "  PRODESCRIPTION.PDC_DESC    || ' ' || PRODESCRIPTION.CPT_CODE ||  "
                    sSql = sSql & "   ' ' || drprocedure.DPC_FAVNAME || ' ' || PRODESCRIPTION.PDC_ALIAS ) LIKE '%" & SearchTerm.Replace("'", "''").ToUpper & "%' "
                Else
                    sSql += "  AND upper(  "
                    sSql += "  PRODESCRIPTION.PDC_DESC    || ' ' || PRODESCRIPTION.CPT_CODE ||  "
                    sSql = sSql & "   ' ' || drprocedure.DPC_FAVNAME || ' ' || PRODESCRIPTION.PDC_ALIAS ) LIKE '%" & SearchTerm.Replace("'", "''").ToUpper & "%' "
                End If
            End If
            ' The consult-type condition carries (+), so it narrows which drprocedure row is
            ' attached instead of dropping items. ConsultType defaults to 'I'.
            sSql = sSql & " and drprocedure.DPC_CONSULTTYPE(+)='" & ConsultType.Replace("'", "''") & "' "
            If Not String.IsNullOrEmpty(hospitalCode.Trim()) Then
                sSql = sSql & " AND PDESC.MH_CODE='" & hospitalCode.Replace("'", "''") & "' "
            End If
            ' Department-wise, an item is kept only if the doctor's department, reached through
            ' doctor and speciality, has it in deptprocedure for ConsultType.
            If Favourite = False And deptWiseProcedure = True Then
                sSql += " AND DECODE(deptprocedure.DP_CODE,NULL,'N','Y')='Y' "
                sSql = sSql & " AND DEPTPROCEDURE.DPC_CONSULTTYPE(+)='" & ConsultType.Replace("'", "''") & "' "
                sSql += " AND DEPTPROCEDURE.pd_code(+) = PDESC.pd_code "
                sSql = sSql & " AND DOCTOR.DO_CODE(+)='" & DoCode.Replace("'", "''") & "' "
                sSql += " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                sSql += " AND SPECIALITY.DP_CODE=DEPTPROCEDURE.DP_CODE "
            End If
            sSql += "  ) Union all     "
            ' Template half: each active COMMONPROCEDUREMAST row becomes an item whose PDCode and
            ' CoCode are the template code, with PROCNAME 'TEMPLATE' and Template 'Y', so callers
            ' can tell templates from single procedures.
            sSql += "  ( SELECT COMMONPROCEDUREMAST.co_code PDCode,   COC_DESC Description,   '' ALIAS,   '' COUCODE ,  "
            ' ProcRate sums over the template's detail procedures. Each one adds the scheme IP
            ' rate less discount when an active scheme row exists for SchemeCode, RoomCode and
            ' hospitalCode, and its plain PDN_RATE otherwise. Two procedures at 500 and 300, with
            ' a 10 percent scheme discount on the first, give 450 + 300 = 750.
            sSql += "  ( select sum(decode(Scheme.sc_CODE,null, PDN_RATE ,Scheme.SCN_IPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_IPRATE,0))/100))) Rate   "
            sSql += "    from prodescription,COMMONPROCEDUREdetl  ,  schemeip scheme where   COMMONPROCEDUREdetl.pd_code = prodescription.pd_code   "
            sSql += "   AND COMMONPROCEDUREdetl.pd_code   =Scheme.pd_code(+)   AND Scheme.sc_CODE(+)    ='" & SchemeCode.Replace("'", "''") & "' and Scheme.rc_CODE(+)   ='" & RoomCode.Replace("'", "''") & "'   "
            sSql = sSql & "   AND scheme.SCC_MHCODE(+)  = '" & hospitalCode.Replace("'", "''") & "'   AND Scheme.SC_STATUS(+)   ='Y' and COMMONPROCEDUREdetl.co_code=COMMONPROCEDUREMAST.co_code) ProcRate,  "
            ' A template is a favourite when Commonproceduremast_Dept links it to the department
            ' of DoCode's speciality.
            sSql += "    '' Outlet,  '' OutletCode,  'TEMPLATE' PROCNAME,     'N' DefSelect,   '' CPT ,   decode((select Commonproceduremast_Dept.co_code "
            sSql += "   from Commonproceduremast_Dept,doctor,speciality where   Commonproceduremast_Dept.co_code=COMMONPROCEDUREMAST.co_code  "
            sSql = sSql & "   and   COC_STATUS='Y' and  speciality.dp_code = Commonproceduremast_Dept.dp_code   AND doctor.do_code = '" & DoCode.Replace("'", "''") & "'   "
            sSql += "     AND speciality.sp_code(+) = doctor.sp_code),null,'N','Y') favourite, '' DPC_FAVNAME,   "
            sSql += "   0 DRRank,'' clinicalproccode   ,'' REPORTTYPE, 0 duration,   'Y' Template,COMMONPROCEDUREMAST.co_code CoCode,  "
            sSql += "    'N' pgc_OrderChecklist,'N' pgc_checklistmandat  "
            ' ipRate repeats that sum without the room-category condition, so any active scheme
            ' row for the procedure and hospital can supply the rate.
            sSql += "    , (select sum(decode(Scheme.sc_CODE,null, "
            sSql += "   PDN_RATE ,Scheme.SCN_IPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_IPRATE,0))/100))) Rate     "
            sSql += "    from prodescription,COMMONPROCEDUREdetl  ,  schemeip scheme where   COMMONPROCEDUREdetl.pd_code = prodescription.pd_code  "
            sSql += "    AND COMMONPROCEDUREdetl.pd_code    =Scheme.pd_code(+)   AND Scheme.sc_CODE(+)      ='" & SchemeCode.Replace("'", "''") & "'   AND scheme.SCC_MHCODE(+)   = '" & hospitalCode.Replace("'", "''") & "'  "
            sSql += "     AND Scheme.SC_STATUS(+)   ='Y' and COMMONPROCEDUREdetl.co_code=COMMONPROCEDUREMAST.co_code) ipRate, "
            sSql += "   'N' ipApproved,   '' IpSchemeCovered,  "
            sSql += "     (select sum(decode(Scheme.sc_CODE,null, PDN_RATE , "
            sSql += "   Scheme.SCN_IPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_IPRATE,0))/100))) Rate  "
            sSql += "    from prodescription,COMMONPROCEDUREdetl  ,  schemeip scheme  "
            sSql += "    where   COMMONPROCEDUREdetl.pd_code = prodescription.pd_code   AND COMMONPROCEDUREdetl.pd_code   =Scheme.pd_code(+)   "
            sSql += "     AND Scheme.sc_CODE(+)     ='" & SchemeCode.Replace("'", "''") & "' and Scheme.rc_CODE(+)  ='" & RoomCode.Replace("'", "''") & "'   AND scheme.SCC_MHCODE(+)  = '" & hospitalCode.Replace("'", "''") & "' "
            sSql += "    AND Scheme.SC_STATUS(+)  ='Y' and COMMONPROCEDUREdetl.co_code=COMMONPROCEDUREMAST.co_code) PDNRATE, "
            sSql += "   '' SchemeCode,'N' ApprovalRequired,'N' Scheme,0 Rate,'' RCCode  "
            sSql += "    ,  '' Ppc_Code,  '' PDC_PICKUPBY, '' Ppc_Color "


            ' With Favourite, only templates linked to the doctor's department are listed;
            ' otherwise every active template is.
            If Favourite Then
                sSql += "  FROM COMMONPROCEDUREMAST,Commonproceduremast_Dept, "
                sSql += "  doctor, "
                sSql += "  speciality "
                sSql += "  WHERE COC_STATUS='Y' and  speciality.dp_code = Commonproceduremast_Dept.dp_code(+) "
                sSql += "  AND doctor.do_code = '" & DoCode.Replace("'", "''") & "' "
                sSql += "  AND speciality.sp_code(+) = doctor.sp_code "
                sSql += "  AND COMMONPROCEDUREMAST.co_code = Commonproceduremast_Dept.co_code "
            Else
                sSql += " FROM COMMONPROCEDUREMAST WHERE COC_STATUS='Y' "
            End If
            If SearchTerm.Length > 0 Then
                If anyWhereSearch = "S" Then
                    sSql += " AND upper( COC_DESC) LIKE '%" & SearchTerm.Replace("'", "''").ToUpper & "%' "
                Else
                    sSql += " AND upper(COC_DESC) LIKE '%" & SearchTerm.Replace("'", "''").ToUpper & "%' "
                End If
            End If

            sSql += "   ) )t  order by T.DESCRIPTION )  "
            ' One-based page bounds, applied to the combined procedure and template list: page 2
            ' of 100 gives rows 101 to 200.
            sSql = sSql & "   where  RowNumber between " & (PageNumber - 1) * ListCount + 1 & "   and " & PageNumber * ListCount

            objCmd.CommandText = sSql
            Using SqlDataReader = objCmd.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            objssql.Close()

            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Returns Nothing on failure, not an empty table.
            Return Nothing
        Finally
            objCmd.Dispose()
            objssql.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' This Method will retun frequency code
    ''' </summary>
    ''' <param name="fmCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFrequencyCode(fmCode As String) As String
        'M_Frequency_Codes
        Dim UConfig As New AppSettings
        ' Looks up DS_CODE in the clinical-prefixed dosagemast for fmCode. rownum = 1 keeps the
        ' first row Oracle returns, with no ordering, so when several rows share fmCode any one of
        ' them may be chosen.
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""
        Dim DsCode As String
        sClinicalUser = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sClinicalUser = UConfig.GetClinicalUser
            sSql = " Select DS_CODE from  "
            sSql = sSql & " " & sClinicalUser & "dosagemast  "
            sSql = sSql & " where FM_CODE = '" & fmCode.Replace("'", "''") & "'    "
            sSql += "   and rownum = 1 "
            SqlCommand.CommandText = sSql
            ' ExecuteScalar gives the first column of the first row, or Nothing when no row
            ' matches, and that value is returned as is.
            DsCode = SqlCommand.ExecuteScalar
            SqlConnection.Close()
            Return DsCode

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return DsCode
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will retun frequency Qty
    ''' </summary>
    ''' <param name="fmCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFrequencyQuantity(fmCode As String) As String
        'M_Frequency_Codes
        Dim UConfig As New AppSettings
        ' Same lookup as GetFrequencyCode, but returning QTY as a string; the first unordered row
        ' for fmCode wins.
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""
        Dim DoseQty As String
        sClinicalUser = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sClinicalUser = UConfig.GetClinicalUser
            sSql = " Select QTY from  "
            sSql = sSql & " " & sClinicalUser & "dosagemast  "
            sSql = sSql & " where FM_CODE = '" & fmCode.Replace("'", "''") & "'    "
            sSql += "   and rownum = 1 "
            SqlCommand.CommandText = sSql
            DoseQty = SqlCommand.ExecuteScalar
            SqlConnection.Close()
            Return DoseQty

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return DoseQty
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will retun frequency list
    ''' </summary>
    ''' <param name="freqDescription"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFrequencyDetails(freqDescription As String) As DataTable
        'M_Frequency_Codes
        Dim UConfig As New AppSettings
        ' Returns at most one dosagemast row whose description equals freqDescription exactly,
        ' with its code, alias, quantity and frequency code. An empty table means no match, and
        ' Nothing means the query failed.
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""

        sClinicalUser = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sClinicalUser = UConfig.GetClinicalUser
            sSql = " Select DS_CODE,DSC_DESC,DSC_ALIAS,QTY,FM_CODE from  "
            sSql = sSql & " " & sClinicalUser & "dosagemast  "
            ' The description must match as stored; no case folding or trimming is applied.
            sSql = sSql & " where DSC_DESC = '" & freqDescription.Replace("'", "''") & "'    "
            sSql += "   and rownum = 1 "
            SqlCommand.CommandText = sSql

            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one page of a patient's visits, outpatient and inpatient together, newest first. OP
    ''' rows come from visitmast and visitdetl, and IP rows from ipadmiss. Both halves of the UNION
    ''' ALL produce the same column list, filling the columns that do not apply with empty strings.
    ''' </summary>
    Public Function GetPatientLastVisitList(PatientId As String, Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1) As DataTable
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand()
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""
        sClinicalUser = ""
        Dim sOracleVersion As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sClinicalUser = UConfig.GetClinicalUser

            sSql = "Select * from ("
            sSql &= " select ROW_NUMBER ()  OVER (order by  visitdate desc) as RowNumber,VisitType,MH_CODE,visitId,"
            sSql &= " pttype,visitdate,DischargeDate,do_code,DOC_NAME,AdmitDoctorCode,AdmitDoctorName,assignedroom, "
            sSql &= " assignedbed,PTC_PTNAME,SEX,PTD_DOB,PTC_MOBILE,PTC_EMAIL,MHC_DESC,expecteddischargedate,bedalloctime, "
            sSql &= " PTC_BLOODGROUP,visittime,EMERGENCY_VISIT,IP_NO,INS_SLNO,DP_CODE,DPC_DESC,SC_CODE "
            sSql &= " from ( select 'OP' VisitType ,VISITMAST.MH_CODE ,visitdetl.pt_no,visitmast.VSC_SLNO visitId ,  "
            ' Dates are turned into 'YYYY-MM-DD HH24:MI:SS' text. That layout sorts as text in
            ' time order, which the visitdate ordering of the mixed OP and IP rows relies on.
            sSql = sSql & " nvl(patient.ptc_pttype,'NO') pttype,TO_CHAR (visitmast.VSD_DATE, 'YYYY-MM-DD HH24:MI:SS') visitdate,"
            sSql = sSql & " '' DischargeDate,visitdetl.do_code , "
            sSql = sSql & " initcap(doctor.DOC_NAME) DOC_NAME,'' AdmitDoctorCode,'' AdmitDoctorName, "
            ' When a salutation alias exists, it and a space are placed before the initcapped
            ' name.
            sSql = sSql & " '' assignedroom,''assignedbed,decode(nvl(SAC_ALIAS,''),'','',SAC_ALIAS||' ')|| INITCAP(PTC_PTNAME) PTC_PTNAME, "
            ' SEX is 'M' or 'F', and null for any other stored value, because the decode has no
            ' default.
            sSql = sSql & " decode(patient.PTC_SEX,'M','M','F','F') SEX, TO_CHAR (PTD_DOB, 'DD-MM-YYYY') PTD_DOB, "
            sSql = sSql & " PTC_MOBILE,PTC_EMAIL,Multihospital.MHC_DESC, "
            ' The blood group text is the group name followed by '+' for rh type 'P' or '-' for
            ' 'N'. BloodGroup is outer-joined, so patients without a group still appear.
            sSql = sSql & " ''expecteddischargedate,'' bedalloctime,BG.BGC_NAME||DECODE(BG.BGC_RHTYPE,'P','+','N','-') PTC_BLOODGROUP, "
            sSql = sSql & " to_char(visitmast.VSD_DATE, 'YYYY-MM-DD HH24:MI:SS') visittime, "
            sSql = sSql & " visitmast.EMERGENCY_VISIT ,'' IP_NO, visitmast.INS_SLNO,Speciality.DP_CODE,department.DPC_DESC, Visitmast.SC_CODE "
            sSql = sSql & " from visitmast, visitdetl, patient,doctor,speciality,salutation ,department ,Multihospital ,BloodGroup BG "
            sSql = sSql & " where visitmast.vsc_slno= visitdetl.vsc_slno and visitdetl.pt_no = patient.pt_no  "
            sSql = sSql & " AND doctor.do_code = visitdetl.do_code and doctor.sp_code = speciality.sp_code AND department.dp_code = speciality.dp_code "
            sSql = sSql & " and salutation.sa_code = patient.sa_code  and Visitmast.MH_CODe = Multihospital.MH_CODE and  "
            sSql = sSql & " Patient.PTC_BLOODGROUP = BG.BG_CODE(+)   and visitdetl.pt_no = '" & PatientId.Replace("'", "''") & "' "
            sSql = sSql & " Union all  "
            sSql = sSql & " SELECT 'IP' VisitType,ipadmiss.IPC_MHCODE  MH_CODE , ipadmiss.pt_no,  ipadmiss.IP_NO visitId, "
            sSql = sSql & " ' ' pttype, TO_CHAR (ipadmiss.ipd_date, 'YYYY-MM-DD HH24:MI:SS')  visitdate ,TO_CHAR (ipadmiss.IPD_DISC, "
            ' IP rows join the doctor table twice: D1 on ipadmiss.do_code gives doc_name and the
            ' department, and D2 on IPC_ADMITDOCODE gives AdmitDoctorName.
            sSql = sSql & " 'YYYY-MM-DD HH24:MI:SS')   DischargeDate, ipadmiss.DO_CODE, nvl(initcap(D1.DOC_NAME),'') doc_name, "
            sSql = sSql & "  ipadmiss.IPC_ADMITDOCODE AdmitDoctorCode, D2.DOC_NAME AdmitDoctorName,'' assignedroom, "
            sSql = sSql & " ''assignedbed, ipadmiss.PTC_PTNAME, "
            sSql = sSql & " decode(patient.PTC_SEX,'M','M','F','F') SEX,TO_CHAR (patient.PTD_DOB, 'DD-MM-YYYY') PTD_DOB,  "
            sSql = sSql & " patient.PTC_MOBILE,patient.PTC_EMAIL, "
            sSql = sSql & " Multihospital.MHC_DESC,''expecteddischargedate,'' bedalloctime, BG.BGC_NAME||DECODE(BG.BGC_RHTYPE,'P','+','N','-') PTC_BLOODGROUP , "
            sSql = sSql & "  '' visittime, '' EMERGENCY_VISIT ,"
            sSql = sSql & "  ipadmiss.IP_NO,  ipadmiss.INS_SLNO, Speciality.DP_CODE, department.DPC_DESC, ipadmiss.SC_CODE "
            sSql = sSql & "  FROM ipadmiss,      doctor D1,  doctor D2, salutation, speciality,  department,  Patient ,Multihospital,"
            sSql = sSql & " BloodGroup BG WHERE   ipadmiss.do_code = D1.do_code   and  "
            sSql = sSql & " D1.sp_code = speciality.sp_code   AND ipadmiss.IPC_ADMITDOCODE = D2.DO_CODE   And  "
            sSql = sSql & " department.dp_code = speciality.dp_code And salutation.sa_code = patient.sa_code and ipadmiss.IPC_MHCODE = Multihospital.MH_CODE and  "
            sSql = sSql & " salutation.sa_code = patient.sa_code AND patient.pt_no = ipadmiss.pt_no  "
            sSql = sSql & "  AND  Patient.PTC_BLOODGROUP = BG.BG_CODE(+)  "
            sSql = sSql & "  AND  ipadmiss.pt_no = '" & PatientId.Replace("'", "''") & "' )  "
            sSql = sSql & "  order by visitdate desc ) "
            ' One-based page bounds: page 1 of 100 gives the 100 latest visits.
            sSql = sSql & "  where  RowNumber between " & (PageNumber - 1) * ListCount + 1 & "   and " & PageNumber * ListCount

            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            SqlConnection.Close()
            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return objDataTable
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' This Method will return Special care list
    ''' </summary>
    ''' <param name="sSearchTerm"></param>
    ''' <param name="templateCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSpecialCareItemList(Optional sSearchTerm As String = "", Optional templateCode As String = "") As DataTable
        ' Returns all active special-care instructions, or only those in template templateCode
        ' when one is given; no paging is applied.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection

            sSql = " SELECT SPECIALCAREINSTRUCTION.SCN_CODE SCCode, "
            sSql = sSql & "  SPECIALCAREINSTRUCTION.SCC_DESC SCDesc "
            sSql = sSql & "  FROM SPECIALCAREINSTRUCTION"
            ' The template detail table is added to FROM, joined and used for ordering only when
            ' templateCode is set, and the three checks must stay in agreement.
            If templateCode <> "" Then
                sSql = sSql & ",SPECIALCARETEMPLATEdetl"
            End If
            sSql = sSql & "  WHERE SPECIALCAREINSTRUCTION.SCC_STATUS='Y' "
            If templateCode <> "" Then
                sSql = sSql & " AND SPECIALCAREINSTRUCTION.scn_code=SPECIALCARETEMPLATEdetl.scn_code and SPECIALCARETEMPLATEdetl.scc_code='" & templateCode.Replace("'", "''") & "' "
            End If

            If Not String.IsNullOrEmpty(sSearchTerm) Then
                sSql = sSql & "   And lower(SPECIALCAREINSTRUCTION.SCC_DESC)  like '%" & sSearchTerm.Replace("'", "''").ToLower & "%' "
            End If
            If templateCode <> "" Then
                ' Within a template, SCN_SORTORDER sets the order, with 0 or missing mapped to
                ' 9999 so unsorted items come last. Without a template no ORDER BY is added.
                sSql = sSql & " order by   DECODE(NVL (SCN_SORTORDER, 0),0,9999,SCN_SORTORDER)"
            End If
            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will return patient bed details
    ''' </summary>
    ''' <param name="Ip_No"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPatientBedInfoById(Ip_No As String) As DataTable
        ' Returns the most recent patient occupancy of a bed (RMC_OCCUPBY 'P') for admission
        ' Ip_No, with room type, nursing station, doctor, admission reason, package and room
        ' details.
        Dim objDataTable As New DataTable
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim sSql As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection

            sSql = "  SELECT IPADMISS.PT_NO,    "
            sSql = sSql & "         IPADMISS.IP_NO, IPADMISS.IPC_CURRCCODE ,     "
            sSql = sSql & "         IPADMISS.IPC_MHCODE mhcode,      "
            sSql = sSql & "            NVL(  IPADMISS.IPC_TAXREQ,'N')   IPC_TAXREQ,    "
            sSql = sSql & "             initcap(ROOMTYPE.RTC_DESC) AS Room_Type, "
            sSql = sSql & "            initcap(NURSTATION.NSC_DESC) AS Nursing_Station,NURSTATION.NS_CODE AS NSCODE,BED.RT_CODE,ROOMTYPE.RTC_ALIAS,"
            sSql = sSql & "            initcap(DOCTOR.DOC_NAME) AS Doctor_Name,DOCTOR.DO_CODE AS Doctor_Code, IPADMISS.IPD_DATE,"
            sSql = sSql & "           IPADMISS.IPD_DATE AS Admission_Date,BED.BD_CODE as BdCode, "
            sSql = sSql & "              initcap(BED.BDC_NO) AS Bed_Number,TO_CHAR(RMALL.RMD_OCCUPDATE,'DD/MM/YYYY HH12:MI AM') AS Occupy_DATE,RMALL.RMC_OCCUPBY AS Occupy_By,"
            sSql = sSql & "         BED.BD_CODE As BedCode,NVL(ROOMMASTER.RMC_DESC,'') As RMC_DESC,ADMNREASON.RSC_DESC AS AdmissionReason,IPADMISS.PK_CODE AS PK_CODE,"

            sSql = sSql & "         PACKAGEMASTER.PKC_DESC AS PKC_DESC,SALUTATION.SAC_ALIAS,ROOMCATEGORY.RCC_DESC,IPADMISS.RC_CODE,IPADMISS.SC_CODE,IPADMISS.INS_SLNO "


            sSql = sSql & "    FROM  RMALL,           "
            sSql = sSql & "             BED, "
            sSql = sSql & "            IPADMISS, "
            sSql = sSql & "             ROOMCATEGORY, roommaster, "
            sSql = sSql & "             ROOMTYPE, NURSTATION,DOCTOR ,ADMNREASON,packagemaster,SALUTATION           "
            sSql = sSql & "    where    (RMALL.BD_CODE = BED.BD_CODE)        "
            sSql = sSql & "               AND (RMALL.IP_NO = IPADMISS.IP_NO) "
            sSql = sSql & "              AND (IPADMISS.RS_CODE = ADMNREASON.RS_CODE)"
            ' Room category, package, room master and the doctor's salutation are outer-joined, so
            ' their absence does not drop the row.
            sSql = sSql & "            AND (IPADMISS.RC_CODE = ROOMCATEGORY.RC_CODE(+)) "
            sSql = sSql & "       AND IPADMISS.PK_CODE = PACKAGEMASTER.PK_CODE(+) "
            sSql = sSql & "            AND (BED.RT_CODE = ROOMTYPE.RT_CODE)"
            ' With an empty Ip_No no admission filter is added, and the newest patient occupancy
            ' across all admissions is returned.
            If Ip_No.Length > 0 Then
                sSql = sSql & "             AND (IPADMISS.IP_NO = '" & Ip_No.Replace("'", "''") & "')"
            End If
            sSql = sSql & "              AND (BED.NS_CODE = NURSTATION.NS_CODE)  "
            sSql = sSql & "            AND (ROOMMASTER.RM_CODE(+) = BED.RM_CODE) "
            sSql = sSql & "            AND (IPADMISS.DO_CODE = DOCTOR.DO_CODE) "
            sSql = sSql & "            AND (RMALL.RMC_OCCUPBY='P') "
            sSql = sSql & " AND (SALUTATION.SA_CODE(+)=DOCTOR.SA_CODE )  "
            sSql = sSql & " Order By RMD_OCCUPDATE desc "
            ' The ordered query is wrapped before ROWNUM is applied, because Oracle assigns ROWNUM
            ' before sorting within one query block. The wrapper therefore keeps the row with the
            ' latest RMD_OCCUPDATE.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 1"
            SqlCommand.CommandText = sSql

            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using

            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' This Method will retrun Service type
    ''' </summary>
    ''' <param name="ipNo"></param>
    ''' <param name="serviceSlno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetServiceTypeOfPatient(ipNo As String, serviceSlno As String) As String
        ' Returns the EQUIPMENT column of the patservice row for ipNo and serviceSlno.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""
        Dim returnVal As String
        sClinicalUser = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sClinicalUser = UConfig.GetClinicalUser
            sSql = " Select EQUIPMENT from  "
            sSql = sSql & " patservice  "
            sSql = sSql & " where IP_NO = '" & ipNo.Replace("'", "''") & "'    "
            sSql = sSql & "   and SV_SLNO = '" & serviceSlno.Replace("'", "''") & "'    "
            SqlCommand.CommandText = sSql
            ' ExecuteScalar uses the first matching row when several exist and gives Nothing when
            ' none does.
            returnVal = SqlCommand.ExecuteScalar
            SqlConnection.Close()
            Return returnVal

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return returnVal
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will return tax details of a doctor's visit rate
    ''' </summary>
    ''' <param name="_DoCode"></param>
    ''' <param name="_VsCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTaxDetailsForDoctor(_DoCode As String, _VsCode As String) As DataTable
        ' Returns the visit-rate tax rows for a doctor and visit code: tax code, description,
        ' sales percent, split percent (0 when unset) and rate.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection

            sSql = "SELECT V.VSC_TAXCODE,T.TXC_DESC,T.TXN_SALPER,NVL(V.VSN_TAXSPLITPER,0)VSN_TAXSPLITPER,V.VSN_RATE   "
            sSql &= " FROM VISIRATE V, TAX T  "
            ' The hospital comes from the session's hoCode rather than from an argument, so this
            ' method depends on an ASP.NET session being present.
            sSql &= " WHERE T.TX_CODE=V.VSC_TAXCODE AND V.DO_CODE='" & _DoCode.Replace("'", "''") & "' AND V.VS_CODE='" & _VsCode.Replace("'", "''") & "' AND V.VSC_MHCODE='" & HttpContext.Current.Session.Item("hoCode") & "'"
            SqlCommand.CommandText = sSql

            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using

            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will return Menu list
    ''' </summary>
    ''' <param name="ModuleCode"></param>
    ''' <param name="UserCode"></param>
    ''' <param name="HospitalCode"></param>
    ''' <param name="LoginType"></param>
    ''' <param name="MenuType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMenuDetails(ModuleCode As String, UserCode As String, HospitalCode As String, LoginType As String, Optional MenuType As String = "") As DataTable
        ' Returns every menu item of ModuleCode, optionally limited to one menu type, in the same
        ' order as GetAppMenu. Unlike GetAppMenu, it applies no paging and no webrights filter, so
        ' the list does not depend on the user's rights group.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sHoCentral As String
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sSql = "Select NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM HOSPITAL "
            SqlCommand.CommandText = sSql
            sHoCentral = SqlCommand.ExecuteScalar
            sSql = " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName, "
            sSql = sSql & " A.NSUBMENU_ID MenuId,b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,  "
            sSql = sSql & " NVL(CMENU_UNIQUEID,'') CMENU_UNIQUEID, "
            sSql = sSql & " row_number() over(order by b.Nmenu_order,b.Nmain_menu,a.Nmenu_order,A.NSUBMENU_NAME ) Rownumber  from  "
            sSql = sSql & " WebMenu A,submenu B where A.CMODULE=B.CMODULE "
            ' A MenuType made only of spaces is treated as absent.
            If MenuType.Trim.Length > 0 Then
                sSql = sSql & " AND B.CMENU_TYPE='" & MenuType.Trim.Replace("'", "''") & "' "
            End If
            sSql = sSql & " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE='" & ModuleCode.Replace("'", "''") & "' "
            sSql = sSql & "  order by b.Nmenu_order,b.Nmain_menu,a.Nmenu_order,A.NSUBMENU_NAME "
            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' This Method will retrun procedure quantity
    ''' </summary>
    ''' <param name="procedureCode"></param>
    ''' <param name="templateCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetProcedureQuantity(procedureCode As String, templateCode As String) As String
        ' Returns con_qty of procedureCode within template templateCode; only active procedures
        ' count.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""
        Dim DoseQty As String
        sClinicalUser = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sClinicalUser = UConfig.GetClinicalUser
            sSql = " SELECT  commonproceduredetl.con_qty "
            sSql = sSql & "  From prodescription,PROCATEGORY ,commonproceduredetl,commonproceduremast  "
            sSql = sSql & "  WHERE (PRODESCRIPTION.PDC_STATUS = 'Y')          "
            sSql = sSql & "  AND  PROCATEGORY.PC_CODE(+)= PRODESCRIPTION.PC_CODE   "
            sSql = sSql & "  AND PRODESCRIPTION.pd_code = commonproceduredetl.pd_code   "
            sSql = sSql & "  AND commonproceduremast.co_code = commonproceduredetl.co_code      "
            sSql = sSql & "  AND COMMONPROCEDUREMAST.co_code   = '" & templateCode.Replace("'", "''") & "'    "
            sSql = sSql & "  AND PRODESCRIPTION.PD_CODE = '" & procedureCode.Replace("'", "''") & "'    "
            sSql = sSql & "  ORDER BY PRODESCRIPTION.PDC_DESC ASC "
            SqlCommand.CommandText = sSql
            ' ExecuteScalar takes the first row of the description-ordered result, and gives
            ' Nothing when the procedure is not in the template.
            DoseQty = SqlCommand.ExecuteScalar
            SqlConnection.Close()
            Return DoseQty

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return DoseQty
        Finally
            SqlConnection.Dispose()
            SqlCommand.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will return equipment procedure list
    ''' </summary>
    ''' <param name="ProcedureName"></param>
    ''' <param name="ScCode"></param>
    ''' <param name="RcCode"></param>
    ''' <param name="Hoc_Code"></param>
    ''' <param name="Ou_Code"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEquipmentProcedureListByProDesc(Optional ProcedureName As String = "", Optional ScCode As String = "", Optional RcCode As String = "", Optional Hoc_Code As String = "", Optional Ou_Code As String = "", Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1) As DataTable
        ' Returns one page of active equipment procedures (EQUIPMENT 'Y', result entry not
        ' required), ordered by description. With ScCode, the query adds scheme detail and scheme
        ' IP rows to report whether the scheme insures each procedure. Without it, insured is the
        ' constant 'N' and the hospital and outlet codes are returned.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""

        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            If ScCode.Trim.Length > 0 Then
                sSql = "  select * from (SELECT  "
                sSql = sSql & "  ROW_NUMBER ()  OVER ( ORDER BY VW_PRODESCRIPTION.PDC_DESC ASC ) as RowNumber , "
                sSql = sSql & "  VW_PRODESCRIPTION.PD_CODE ProCode , "
                ' Both branches of this DECODE give PDC_DESC, so ProDesc is the procedure
                ' description whether or not a scheme description exists.
                sSql = sSql & "         DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), "
                sSql = sSql & "                 '0', VW_PRODESCRIPTION.PDC_DESC, "
                sSql = sSql & "                 VW_PRODESCRIPTION.PDC_DESC) ProDesc, "
                sSql = sSql & "         VW_PRODESCRIPTION.PDC_ALIAS ProAlias, "
                sSql = sSql & "         VW_PRODESCRIPTION.PDN_RATE ProRate, "
                sSql = sSql & "         procategory.pc_code CategCode, "
                ' insured is 'N' when no SCHEMEIP row matched; otherwise it is that row's status,
                ' with a missing status read as 'Y'.
                sSql = sSql & "         DECODE (NVL (SCHEMEIP.PD_CODE, 'N'), "
                sSql = sSql & "                 'N', 'N', "
                sSql = sSql & "                 NVL (SCHEMEIP.SC_STATUS, 'Y')) "
                sSql = sSql & "            insured, "
                sSql = sSql & "         NVL (PDC_HOUR, 'N') PDC_HOUR, "
                sSql = sSql & "         NVL (PDC_MINHOUR, 0) PDC_MINHOUR, "
                sSql = sSql & "         NVL (EQUIPMENT, 'N') EQUIPMENT,NVL(PDC_RATEDIT,'N') AS PDC_RATEDIT "
                sSql = sSql & "    FROM VW_PRODESCRIPTION, "
                sSql = sSql & "         procategory, "
                sSql = sSql & "         progroup, "
                sSql = sSql & "         SCHEMEDETL, "
                sSql = sSql & "         SCHEMEIP "
                sSql = sSql & "   WHERE     procategory.pc_code = progroup.pc_code "
                sSql = sSql & "         AND (NVL (EQUIPMENT, 'N') = 'Y') "
                sSql = sSql & "         AND progroup.pg_code = VW_PRODESCRIPTION.pg_code "
                If Hoc_Code.Trim.Length > 0 Then
                    sSql = sSql & "AND VW_PRODESCRIPTION.MH_CODE='" & Hoc_Code.Trim.Replace("'", "''") & "' "
                End If
                If Ou_Code.Trim.Length > 0 Then
                    sSql = sSql & "AND VW_PRODESCRIPTION.OU_CODE='" & Ou_Code.Trim.Replace("'", "''") & "' "
                End If
                If ProcedureName.Length > 0 Then
                    ' The name is upper-cased before it is matched against description or alias,
                    ' and the OR is bracketed so it stays inside the surrounding AND conditions.
                    sSql = sSql & " AND  ( DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'),'0', VW_PRODESCRIPTION.PDC_DESC,VW_PRODESCRIPTION.PDC_DESC) like '%" & ProcedureName.ToUpper.Replace("'", "''") & "%' "
                    sSql = sSql & " OR  PDC_ALIAS like '%" & ProcedureName.ToUpper.Replace("'", "''") & "%') "
                End If
                sSql = sSql & "         AND VW_PRODESCRIPTION.PDC_STATUS = 'Y' "
                sSql = sSql & "         AND SCHEMEDETl.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
                ' SCHEMEDETL.SC_CODE is compared without (+), so this branch keeps only procedures
                ' that have a SCHEMEDETL row for ScCode.
                sSql = sSql & "         AND SCHEMEDETl.SC_CODE = '" & ScCode.Trim.Replace("'", "''") & "' "
                sSql = sSql & "         AND SCHEMEIP.SCC_mhCODE(+) = '" & Hoc_Code.Trim.Replace("'", "''") & "' "
                sSql = sSql & "         AND SCHEMEIP.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
                sSql = sSql & "         AND SCHEMEIP.SC_CODE(+) = '" & ScCode.Trim.Replace("'", "''") & "' "
                ' All the SCHEMEIP conditions carry (+), so a procedure with no active IP scheme
                ' row for this hospital, scheme and room category is kept with insured 'N'.
                sSql = sSql & "         AND NVL (SCHEMEIP.SC_STATUS(+), 'Y') = 'Y' "
                sSql = sSql & "         AND SCHEMEIP.RC_CODE(+) = '" & RcCode.Trim.Replace("'", "''") & "' "
                sSql = sSql & "  AND (NVL (VW_PRODESCRIPTION.PDC_RESULTENTRY, 'N') = 'N')"
                sSql = sSql & "ORDER BY DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), "
                sSql = sSql & "                 '0', VW_PRODESCRIPTION.PDC_DESC, "
                sSql = sSql & "                 VW_PRODESCRIPTION.PDC_DESC) ASC "
                ' One-based page bounds: page 3 of 10 gives rows 21 to 30.
                sSql = sSql & " )where  RowNumber between " & (PageNumber - 1) * ListCount + 1 & "   and " & PageNumber * ListCount
            Else

                sSql = " SELECT * FROM(   SELECT "
                sSql = sSql & "  ROW_NUMBER ()  OVER ( ORDER BY VW_PRODESCRIPTION.PDC_DESC ASC ) as RowNumber , "
                sSql = sSql & "VW_PRODESCRIPTION.PD_CODE ProCode,  "
                sSql = sSql & "VW_PRODESCRIPTION.PDC_DESC as  ProDesc,  "
                sSql = sSql & "VW_PRODESCRIPTION .PDC_ALIAS ProAlias,  "
                sSql = sSql & "VW_PRODESCRIPTION .PDN_RATE ProRate,  "
                sSql = sSql & "PROCATEGORY.PC_CODE CategCode,   "
                sSql = sSql & "'N' insured,  "
                sSql = sSql & "NVL(PDC_HOUR, 'N') PDC_HOUR,  "
                sSql = sSql & "nvl(PDC_MINHOUR,0) PDC_MINHOUR,  "
                sSql = sSql & "NVL(EQUIPMENT,'N') EQUIPMENT,  "
                sSql = sSql & "VW_PRODESCRIPTION.MH_CODE,  "
                sSql = sSql & "VW_PRODESCRIPTION.OU_CODE,NVL(PDC_RATEDIT,'N') AS PDC_RATEDIT  "
                sSql = sSql & "FROM VW_PRODESCRIPTION ,procategory,progroup "
                sSql = sSql & "where  VW_PRODESCRIPTION.PDC_STATUS = 'Y'   "
                sSql = sSql & "AND NVL(VW_PRODESCRIPTION.EQUIPMENT,'N') = 'Y'  "
                sSql = sSql & "AND PROGROUP.PG_CODE = VW_PRODESCRIPTION.PG_CODE  "
                sSql = sSql & "AND PROCATEGORY.PC_CODE = PROGROUP.PC_CODE "

                If Hoc_Code.Trim.Length > 0 Then
                    sSql = sSql & "AND VW_PRODESCRIPTION.MH_CODE='" & Hoc_Code.Trim.Replace("'", "''") & "' "
                End If
                If Ou_Code.Trim.Length > 0 Then
                    sSql = sSql & "AND VW_PRODESCRIPTION.OU_CODE='" & Ou_Code.Trim.Replace("'", "''") & "' "
                End If
                If ProcedureName.Length > 0 Then
                    sSql = sSql & " AND (VW_PRODESCRIPTION.PDC_DESC like '%" & ProcedureName.ToUpper.Replace("'", "''") & "%'"
                    sSql = sSql & " OR  PDC_ALIAS like '%" & ProcedureName.ToUpper.Replace("'", "''") & "%') "
                End If
                sSql = sSql & "  AND (NVL (VW_PRODESCRIPTION.PDC_RESULTENTRY, 'N') = 'N')"
                sSql = sSql & " ORDER BY VW_PRODESCRIPTION.PDC_DESC ASC"
                sSql = sSql & " )where  RowNumber between " & (PageNumber - 1) * ListCount + 1 & "   and " & PageNumber * ListCount
            End If
            SqlCommand.CommandText = sSql

            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using

            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will retrun Multiple Procedure list
    ''' </summary>
    ''' <param name="ProcedureName"></param>
    ''' <param name="ScCode"></param>
    ''' <param name="RcCode"></param>
    ''' <param name="Hoc_Code"></param>
    ''' <param name="Ou_code"></param>
    ''' <param name="ListCount"></param>
    ''' <param name="PageNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMultipleProcedureListByProDesc(Optional ProcedureName As String = "", Optional ScCode As String = "", Optional RcCode As String = "", Optional Hoc_Code As String = "", Optional Ou_code As String = "", Optional ListCount As Integer = 100, Optional PageNumber As Integer = 1) As DataTable
        ' Returns one page of active procedures with their tax data, matched on description, alias
        ' or CPT code and ranked by where ProcedureName first occurs. With ScCode, scheme detail,
        ' IP scheme coverage and discount authority and category are outer-joined. Without it,
        ' equipment procedures are excluded and the scheme columns are constants.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""

        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            If ScCode.Trim.Length > 0 Then

                sSql = "   select * from ( SELECT  "
                ' Ranking is by instr(description||alias, term), so a match at the start ranks
                ' ahead of a later one: term 'CBC' gives 1 for 'CBC PANEL' and 7 for 'URINE CBC'.
                ' A row matched only on its CPT code has position 0 and so comes first.
                sSql = sSql & "   ROW_NUMBER ()  OVER (order by   instr(DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), '0',  "
                sSql = sSql & "   VW_PRODESCRIPTION.PDC_DESC,  VW_PRODESCRIPTION.PDC_DESC) || VW_PRODESCRIPTION.PDC_ALIAS ,'" & ProcedureName.ToUpper.Replace("'", "''") & "'  )  asc) as RowNumber , "
                sSql = sSql & "   VW_PRODESCRIPTION.PD_CODE ProCode,   "
                sSql = sSql & "         DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), "
                sSql = sSql & "         '0', VW_PRODESCRIPTION.PDC_DESC, "
                sSql = sSql & "         VW_PRODESCRIPTION.PDC_DESC) ProDesc, "
                sSql = sSql & "         VW_PRODESCRIPTION.PDC_ALIAS ProAlias, "
                sSql = sSql & "         VW_PRODESCRIPTION.PDN_RATE ProRate, "
                sSql = sSql & "         VW_PRODESCRIPTION.CPT_CODE CptCode, "
                sSql = sSql & "         NVL(VW_PRODESCRIPTION.PDN_TAXSPLITPER,0) TAXSPLITPER, "
                sSql = sSql & "         TAX.TXC_DESC,"
                sSql = sSql & "         TAX.TXN_PURPER,"
                sSql = sSql & "         NVL(TAX.TXN_SALPER,0) TXN_SALPER,"
                sSql = sSql & "         NVL(TAX.TXN_MRPPER,0) TXN_MRPPER,"
                sSql = sSql & "         TAX.TX_CODE,"
                sSql = sSql & "         procategory.pc_code CategCode, "
                sSql = sSql & "         DECODE (NVL (SCHEMEIP.PD_CODE, 'N'), 'N', 'N', nvl(SCHEMEIP.SC_STATUS,'Y')) insured, "
                sSql = sSql & "         SCC_DACODE DA_Code,"
                sSql = sSql & "         SCC_DCCODE DC_Code, "
                sSql = sSql & "         DISCOUNTAUTHORITY.dac_desc DisAuthority,DISCOUNTCATEGORY.DCC_DESC DisCategory,NVL(PDC_RATEDIT,'N') AS PDC_RATEDIT,procategory.PCC_DESC "
                sSql = sSql & "         FROM VW_PRODESCRIPTION, "
                sSql = sSql & "         procategory, "
                sSql = sSql & "         progroup, "
                sSql = sSql & "         SCHEMEDETL, "
                sSql = sSql & "         SCHEMEIP, "
                sSql = sSql & "         TAX, "
                sSql = sSql & "         DISCOUNTAUTHORITY, DISCOUNTCATEGORY "
                ' Tax is outer-joined, so procedures without a tax code still appear, with null
                ' tax fields and 0 for the sales and MRP percentages.
                sSql = sSql & "         WHERE  (TAX.TX_CODE(+)=VW_PRODESCRIPTION.PDC_TAXCODE)"
                sSql = sSql & "         AND     procategory.pc_code = progroup.pc_code "
                sSql = sSql & "         AND progroup.pg_code = VW_PRODESCRIPTION.pg_code "
                sSql = sSql & "         AND VW_PRODESCRIPTION.PDC_STATUS = 'Y' "
                sSql = sSql & "         AND SCHEMEDETl.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
                ' Here SCHEMEDETL.SC_CODE carries (+), so procedures outside the scheme still
                ' appear, unlike in the equipment list.
                sSql = sSql & "         AND SCHEMEDETl.SC_CODE(+) = '" & ScCode.Trim.Replace("'", "''") & "' "
                sSql = sSql & "         AND SCHEMEIP.SCC_mhCODE(+) = '" & Hoc_Code.Trim.Replace("'", "''") & "' "
                sSql = sSql & "         AND SCHEMEIP.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
                sSql = sSql & "         AND SCHEMEIP.SC_CODE(+) = '" & ScCode.Trim.Replace("'", "''") & "' "
                sSql = sSql & "         AND NVL (SCHEMEIP.SC_STATUS(+), 'Y') = 'Y' "
                sSql = sSql & "         AND SCHEMEIP.RC_CODE(+) = '" & RcCode.Trim.Replace("'", "''") & "' "
                ' Discount authority and category come from the matched SCHEMEIP row and are
                ' outer-joined, so they are null when there is no scheme row or no code.
                sSql = sSql & "         AND SCHEMEIP.SCC_DACODE          = DISCOUNTAUTHORITY.DA_CODE(+) "
                sSql = sSql & "         AND SCHEMEIP.SCC_DCCODE          = DISCOUNTCATEGORY.DC_CODE(+) "
                If Hoc_Code.Trim.Length > 0 Then
                    sSql = sSql & "AND VW_PRODESCRIPTION.MH_CODE='" & Hoc_Code.Trim.Replace("'", "''") & "' "
                End If
                If Ou_code.Trim.Length > 0 Then
                    sSql = sSql & "AND VW_PRODESCRIPTION.OU_CODE='" & Ou_code.Trim.Replace("'", "''") & "' "
                End If
                If ProcedureName.Length > 0 Then
                    sSql = sSql & " AND (DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'),'0', VW_PRODESCRIPTION.PDC_DESC,VW_PRODESCRIPTION.PDC_DESC) like '%" & ProcedureName.ToUpper.Replace("'", "''") & "%'"
                    sSql = sSql & " OR VW_PRODESCRIPTION.PDC_ALIAS like '%" & ProcedureName.ToUpper.Replace("'", "''") & "%' "
                    ' CPT code is a third match target here, which is how a row can match with an
                    ' instr position of 0.
                    sSql = sSql & " OR VW_PRODESCRIPTION.CPT_CODE like '%" & ProcedureName.ToUpper.Replace("'", "''") & "%') "
                End If
                sSql = sSql & "         AND (NVL (VW_PRODESCRIPTION.PDC_RESULTENTRY, 'N') = 'N') "
                sSql = sSql & "ORDER BY instr(DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), "
                sSql = sSql & "                 '0', VW_PRODESCRIPTION.PDC_DESC, "
                sSql = sSql & "                 VW_PRODESCRIPTION.PDC_DESC) || VW_PRODESCRIPTION.PDC_ALIAS ,'" & ProcedureName.ToUpper.Replace("'", "''") & "') ASC "
                sSql = sSql & " )where  RowNumber between " & (PageNumber - 1) * ListCount + 1 & "   and " & PageNumber * ListCount
            Else

                sSql = " SELECT * FROM(   SELECT "
                sSql = sSql & "  ROW_NUMBER ()  OVER (order by   instr(VW_PRODESCRIPTION.PDC_DESC || VW_PRODESCRIPTION.PDC_ALIAS,'" & ProcedureName.ToUpper.Replace("'", "''") & "')  asc) as RowNumber , "
                sSql = sSql & " VW_PRODESCRIPTION.PD_CODE ProCode,"
                sSql = sSql & " VW_PRODESCRIPTION.PDC_DESC ProDesc,"
                sSql = sSql & " VW_PRODESCRIPTION.PDC_ALIAS ProAlias,"
                sSql = sSql & " VW_PRODESCRIPTION.PDN_RATE ProRate,"
                sSql = sSql & " VW_PRODESCRIPTION.CPT_CODE CptCode,"
                sSql = sSql & " NVL(VW_PRODESCRIPTION.PDN_TAXSPLITPER,0) TAXSPLITPER, "
                sSql = sSql & " PROCATEGORY.PC_CODE CategCode, "
                sSql = sSql & " 'N' insured,"
                sSql = sSql & " '' DA_Code,"
                sSql = sSql & " '' DC_Code, "
                sSql = sSql & " TAX.TX_CODE,"
                sSql = sSql & " TAX.TXC_DESC,"
                sSql = sSql & " TAX.TXN_PURPER,"
                sSql = sSql & "   NVL(TAX.TXN_SALPER,0) TXN_SALPER,"
                sSql = sSql & " NVL(TAX.TXN_MRPPER,0) TXN_MRPPER,"
                sSql = sSql & "  '' DisAuthority,'' DisCategory,NVL(PDC_RATEDIT,'N') AS PDC_RATEDIT,procategory.PCC_DESC "
                sSql = sSql & " FROM TAX,VW_PRODESCRIPTION ,procategory,progroup"
                sSql = sSql & " WHERE  (TAX.TX_CODE(+)=VW_PRODESCRIPTION.PDC_TAXCODE)"
                sSql = sSql & " AND VW_PRODESCRIPTION.PDC_STATUS             = 'Y'"
                sSql = sSql & " AND PROGROUP.PG_CODE = VW_PRODESCRIPTION.PG_CODE"
                sSql = sSql & " AND PROCATEGORY.PC_CODE = PROGROUP.PC_CODE"
                ' This branch leaves equipment procedures out; the scheme branch above does not
                ' filter on EQUIPMENT.
                sSql = sSql & " AND NVL(VW_PRODESCRIPTION.EQUIPMENT,'N') = 'N' "
                sSql = sSql & " AND (NVL(VW_PRODESCRIPTION.PDC_RESULTENTRY,'N')='N' ) "
                If Hoc_Code.Trim.Length > 0 Then
                    sSql = sSql & "AND VW_PRODESCRIPTION.MH_CODE='" & Hoc_Code.Trim.Replace("'", "''") & "' "
                End If
                If Ou_code.Trim.Length > 0 Then
                    sSql = sSql & "AND VW_PRODESCRIPTION.OU_CODE='" & Ou_code.Trim.Replace("'", "''") & "' "
                End If
                If ProcedureName.Length > 0 Then
                    sSql = sSql & " AND ( VW_PRODESCRIPTION.PDC_DESC like '%" & ProcedureName.ToUpper.Replace("'", "''") & "%'"
                    sSql = sSql & "  OR VW_PRODESCRIPTION.PDC_ALIAS like '%" & ProcedureName.ToUpper.Replace("'", "''") & "%'"
                    sSql = sSql & "  OR VW_PRODESCRIPTION.CPT_CODE like '%" & ProcedureName.ToUpper.Replace("'", "''") & "%') "
                End If
                sSql = sSql & " ORDER BY instr(VW_PRODESCRIPTION.PDC_DESC || VW_PRODESCRIPTION.PDC_ALIAS,'" & ProcedureName.ToUpper.Replace("'", "''") & "') ASC "
                sSql = sSql & " )where  RowNumber between " & (PageNumber - 1) * ListCount + 1 & "   and " & PageNumber * ListCount

            End If
            SqlCommand.CommandText = sSql

            Using SqlDataReader = SqlCommand.ExecuteReader

                objDataTable.Load(SqlDataReader)
            End Using
            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will return doctor details
    ''' </summary>
    ''' <param name="hospitalCode"></param>
    ''' <param name="doctorCode"></param>
    ''' <param name="userCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDoctorDetails(hospitalCode As String, doctorCode As String, userCode As String) As DataTable
        ' Returns the active doctor doctorCode as seen by userCode in hospitalCode. The doctor
        ' must be active in doctor and in doctor_multi and linked to the user in userdrlink for
        ' that hospital; otherwise the table is empty.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""
        sClinicalUser = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sClinicalUser = UConfig.GetClinicalUser
            ' COMBINED_IMAGEPATH joins the hospital's web image path and the doctor's image path
            ' with '/'.
            sSql = " SELECT  A.doc_name,a.do_code,A.doc_qual Qualification ,A.DOC_MOBILE,E.dp_code,E.DPC_DESC,A.DOC_STATUS ,CONCAT(CONCAT(H.HOC_WEB_IMAGEPATH, '/'), A.DOC_IMAGEPATH) AS COMBINED_IMAGEPATH   "
            sSql = sSql & "  from doctor A,doctor_multi B,userdrlink C ,  speciality D,   department E  ,hospital H"
            sSql = sSql & "  where B.mh_code='" & hospitalCode.Replace("'", "''") & "'   and A.DOC_STATUS='Y' and B.DOC_STATUS='Y'         "
            sSql = sSql & "  AND A.sp_code = D.sp_code     "
            sSql = sSql & "  AND D.dp_code = E.dp_code       "
            ' The user link must be for the same hospital as the doctor_multi row, as in
            ' GetDoctorList.
            sSql = sSql & "  and a.do_code=b.do_code and a.do_code=c.do_code     "
            sSql = sSql & "  and b.mh_code=c.ud_mhcode  and C.us_code   = '" & userCode.Replace("'", "''") & "'    "
            sSql = sSql & "  and A.DO_CODE = '" & doctorCode.Replace("'", "''") & "'    "

            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This Method will retrun Discharge summary list
    ''' </summary>
    ''' <param name="hospitalCode"></param>
    ''' <param name="doctorCode"></param>
    ''' <param name="userCode"></param>
    ''' <param name="fromDate"></param>
    ''' <param name="toDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDischargeRequestList(hospitalCode As String, doctorCode As String, userCode As String, fromDate As String, toDate As String) As DataTable
        ' Returns discharge requests (IPC_DICREQSTATUS 'Y') for admissions of doctorCode in
        ' hospitalCode whose request date falls in the inclusive day range fromDate to toDate,
        ' with patient, doctor, department code, bed and nursing station.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser As String = ""
        sClinicalUser = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            sClinicalUser = UConfig.GetClinicalUser
            sSql = " SELECT DISREQUESTDETL.Req_date as RequestDate,IPADMISS.ip_no,INITCAP(Patient.Ptc_ptname) Ptc_ptname,INITCAP(DOCTOR.Doc_Name)     "
            ' Sex codes M, F, T and O become words, and any other value becomes 'Other'.
            sSql = sSql & "  Doc_Name,IPADMISS.DO_CODE,SPECIALITY.DP_CODE,decode(IPADMISS.ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex ,  "
            sSql = sSql & " BED.bdc_no,NURSTATION.nsc_alias FROM DISREQUESTDETL,IPADMISS,DOCTOR,SPECIALITY,BED,NURSTATION,salutation,Patient," & sClinicalUser & "dischargesummary"
            sSql = sSql & "  Dissum WHERE  IPADMISS.DO_CODE=DOCTOR.DO_CODE  AND  DOCTOR.SP_CODE=SPECIALITY.SP_CODE  and  IPADMISS.Pt_no=Patient.Pt_no and        "
            ' The discharge summary is outer-joined on both admission and doctor, so requests
            ' without a summary are still returned.
            sSql = sSql & "  IPADMISS.ip_no=Dissum.ip_no(+) AND IPADMISS.DO_CODE = Dissum.do_code(+) and "
            sSql = sSql & "  IPADMISS.bd_code=BED.bd_code and  BED.ns_code=NURSTATION.ns_code AND ipadmiss.sa_code = salutation.sa_code(+)  and      "
            sSql = sSql & "  IPC_DICREQSTATUS ='Y' and DISREQUESTDETL.IP_NO=IPADMISS.IP_NO    "
            sSql = sSql & "  AND IPADMISS.DO_CODE = '" & doctorCode.Replace("'", "''") & "'    "
            sSql = sSql & "  AND IPADMISS.IPC_MHCODE   = '" & hospitalCode.Replace("'", "''") & "'    "
            ' fromDate and toDate are parsed by Convert.ToDateTime under the server's current
            ' culture, then rewritten in invariant dd/MM/yyyy with 00:00:00 and 23:59:59, so both
            ' whole days are included. A string that cannot be parsed throws, which ends in the
            ' Catch and a Nothing result.
            sSql = sSql & "  and DISREQUESTDETL.Req_date  between to_date('" & Convert.ToDateTime(fromDate).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & " and  to_date('" & Convert.ToDateTime(toDate).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "

            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            Return objDataTable

        Catch ex As System.Exception
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' This Method will retrun Doctor Appointments List
    ''' </summary>
    ''' <param name="PtNo"></param>
    ''' <param name="hoCode"></param>
    ''' <param name="DoCode"></param>
    ''' <param name="VisitDate"></param>
    ''' <param name="DeptCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetReferenceItems(PtNo As String, hoCode As String, Optional DoCode As String = "", Optional VisitDate As Date = Nothing, Optional DeptCode As String = "", Optional Callfrom As String = "", Optional sVrqSlno As String = "", Optional IpNo As String = "") As DataTable
        ' Returns the visit requests of patient PtNo in hospital hoCode that are not cancelled.
        ' Callfrom 'APICall' gives the full detail set with optional filters; any other value
        ' gives only the visit date text and the two doctor names for requests made by DoCode.
        ' Both reads run inside one transaction, committed after loading and rolled back on
        ' failure.
        Dim UConfig As New AppSettings
        Dim SqlConnection As New OleDbConnection
        Dim SqlCommand As New OleDbCommand
        Dim objTrans As OleDbTransaction
        Dim objDataTable As New DataTable
        Dim sSql As String = ""
        Dim sApiVer As String = ""
        Try
            SqlConnection.ConnectionString = UConfig.GetConnectionString
            SqlConnection.Open()
            SqlCommand.Connection = SqlConnection
            objTrans = SqlConnection.BeginTransaction()
            SqlCommand.Transaction = objTrans

            ' The OPC_TOKEN_CHK parameter in VW_OPPARAM for hoCode decides which token columns are
            ' read below.
            sSql = "select OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE='" & hoCode.Replace("'", "''") & "'"
            SqlCommand.CommandText = sSql
            ' Concatenating with an empty string turns a missing value into an empty string before
            ' Trim.
            sApiVer = SqlCommand.ExecuteScalar & ""
            sApiVer = sApiVer.Trim

            If Callfrom = "APICall" Then
                sSql = " SELECT  "
                sSql = sSql & "   A.VRQ_SLNO VREQSLNO, A.VRD_DATE VREQBYDATE, A.PT_NO PTNO,  "
                sSql = sSql & "   A.DO_CODE VREQTODOCODE, A.VRC_REQBY VREQBYDOCODE, A.VRC_REMARKS VISITREMARKS, A.VRC_REPLYREMARKS as ReplyRemark,D.DPC_DESC as DocDeptDesc,"
                ' Advance bookings ('B') show the visit date with its time; other types show the
                ' date only.
                sSql = sSql & "(CASE WHEN A.VSC_TYPE = 'B'"
                sSql = sSql & " THEN to_char( A.VRD_VISITDATE,'dd/mm/yyyy hh:mi AM') "
                sSql = sSql & "  ELSE to_char( A.VRD_VISITDATE,'dd/mm/yyyy') "
                sSql = sSql & "  END) AS VREQTODATE,A.VRD_VISITDATE,"
                sSql = sSql & "   Decode(A.VSC_TYPE,'B','Advance Booking','V','Consultation','A','Admission','D','Diet Counseling','O','Reference to OP','I','Reference to IP') VISITTYPE,A.VSC_TYPE VISITTYPECODE, A.VRC_CANCEL VREQCANCEL,  "
                sSql = sSql & "   A.VRC_CLOSE VREQCLOSE, A.VSC_SLNO VISITSLNO, A.EDDATE EDITDATE,  "
                sSql = sSql & "   A.US_CODE USERCODE, A.VRC_CLOSEDUSCODE VREQCLOSEDUSERCODE, A.VRD_CLOSEDDATE VREQCLOSEDDATE,  "
                sSql = sSql & "   A.VRC_REQIPNO VREQIPNO, A.VSC_PRESCAPPRREQ VAPPROVALREQ,B.DOC_NAME DOCTORTONAME,  "
                sSql = sSql & "decode(nvl(A.VRC_REQTYPE,'R'),'R','Routine','U','Urgent','E','Emergency') as ReqType,nvl(A.VRC_REQTYPE,'R') VRC_REQTYPE ,MH.MHC_DESC,A.VRC_REQTOMHCODE  "
                ' 'T' reads the appointment date-time and serial number; any other value reads
                ' PTD_DATE and DON_TOKEN. Both cases use the same aliases, so callers see one
                ' column set.
                If sApiVer = "T" Then
                    sSql = sSql & ",to_char(E.ptd_datetime,'dd/mm/yyyy hh:mi AM') TknApoinmentDate,E.apn_serialno TokenNumber"
                Else
                    sSql = sSql & " ,to_char(E.PTD_DATE,'dd/mm/yyyy') TknApoinmentDate,E.DON_TOKEN TokenNumber"
                End If
                sSql = sSql & " ,F.RSC_DESC AdmnReason,G.doc_name doctorbyname,A.VSC_OBSTATUS  "
                sSql = sSql & "   FROM VISITREQMAST A,DOCTOR B"
                sSql = sSql & "   ,SPECIALITY C,DEPARTMENT D,ADVBOOKBLCK E,MultiHospital MH  "
                sSql = sSql & " , ADMNREASON F,doctor G "
                sSql = sSql & "   WHERE "
                ' NVL(VRC_CANCEL,'P')='P' keeps requests with no cancel flag or a flag of 'P'.
                sSql = sSql & "   NVL(VRC_CANCEL,'P')='P' "
                sSql = sSql & "   AND A.VRC_REQTOMHCODE=MH.MH_CODE(+)"
                sSql = sSql & "   AND  A.DO_CODE=B.DO_CODE "
                sSql = sSql & "   AND  B.SP_CODE=C.SP_CODE "
                sSql = sSql & "   AND  C.DP_CODE=D.DP_CODE "
                sSql = sSql & "   AND  A.PT_NO ='" & PtNo.Replace("'", "''") & "'"
                ' ADVBOOKBLCK is outer-joined, so requests without a booking still appear, with
                ' empty token columns.
                sSql = sSql & "   AND  E.VRQ_SLNO(+) = A.VRQ_SLNO "
                sSql = sSql & "   AND  A.VRC_MHCODE = '" & hoCode.Replace("'", "''") & "' "
                sSql = sSql & "   AND  A.vrc_reqby = G.do_code"
                If sVrqSlno.Trim <> "" Then
                    sSql = sSql & "   AND  A.VRQ_SLNO='" & sVrqSlno.Replace("'", "''") & "' "
                End If
                If DoCode <> "" Then
                    ' DoCode filters the requesting doctor (VRC_REQBY), not the doctor the request
                    ' is addressed to.
                    sSql = sSql & " AND   VRC_REQBY='" & DoCode.Replace("'", "''") & "'"
                End If
                ' A VisitDate left at its default (Nothing, which is the minimum Date) adds no
                ' filter. Otherwise the request date is truncated and compared with that day.
                If Not VisitDate = Nothing Then
                    sSql = sSql & " AND  TRUNC(A.VRD_DATE)=to_date('" & VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                End If
                If Not String.IsNullOrEmpty(DeptCode) Then
                    sSql = sSql & " AND D.DP_CODE='" & DeptCode.Replace("'", "''") & "' "
                End If
                If IpNo <> "" Then
                    sSql = sSql & " and A.VRC_REQIPNO        = '" & IpNo.Replace("'", "''") & "' "
                End If
                ' The admission reason is outer-joined, so requests that are not admissions keep a
                ' null AdmnReason.
                sSql = sSql & " AND  A.RS_CODE = F.RS_CODE (+) "
                sSql = sSql & " order by  A.VRD_DATE DESC "
            Else
                ' The short form returns only the target date text and the two doctor names,
                ' ordered newest request first.
                sSql = "SELECT ("
                sSql = sSql & " CASE"
                sSql = sSql & " WHEN a.vsc_type = 'B' THEN TO_CHAR(a.vrd_visitdate,'dd/mm/yyyy hh:mi AM')"
                sSql = sSql & " ELSE TO_CHAR(a.vrd_visitdate,'dd/mm/yyyy')"
                sSql = sSql & " END ) AS vreqtodate,"
                sSql = sSql & " b.doc_name doctortoname"
                sSql = sSql & " ,g.doc_name doctorbyname"
                sSql = sSql & " FROM visitreqmast a, doctor b, doctor g"
                sSql = sSql & " WHERE"
                sSql = sSql & " a.do_code = b.do_code"
                sSql = sSql & " AND a.pt_no = '" & PtNo.Replace("'", "''") & "'"
                sSql = sSql & " AND   a.vrc_mhcode = '" & hoCode.Replace("'", "''") & "'"
                ' This branch always filters on the requesting doctor DoCode, so it lists only
                ' that doctor's own requests.
                sSql = sSql & " AND   a.vrc_reqby = '" & DoCode.Replace("'", "''") & "'"
                sSql = sSql & " AND   a.vrc_reqby = g.do_code"
                sSql = sSql & "  AND NVL(VRC_CANCEL,'P')='P'"
                If IpNo <> "" Then
                    sSql = sSql & " and A.VRC_REQIPNO        = '" & IpNo.Replace("'", "''") & "' "
                End If
                sSql = sSql & "ORDER BY a.vrd_date DESC"
            End If
            SqlCommand.CommandText = sSql
            Using SqlDataReader = SqlCommand.ExecuteReader
                objDataTable.Load(SqlDataReader)
            End Using
            ' Commit ends the transaction opened for these reads, before the connection is closed.
            objTrans.Commit()
            SqlConnection.Close()
            Return objDataTable
        Catch ex As System.Exception
            ' objTrans is Nothing when the failure happened before BeginTransaction, and in that
            ' case the rollback is skipped.
            If objTrans IsNot Nothing Then objTrans.Rollback()
            UConfig.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType().Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCommand.Dispose()
            SqlConnection.Dispose()
        End Try
    End Function
End Class
