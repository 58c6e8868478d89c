' Supports uniform requests raised by HR or a head of department. It reads employee lookups and
' department lists from the payroll database, and request headers and detail lines from the main
' database. Each method opens its own OLE DB connection, runs its SQL, and disposes the command
' and connection in Finally. Errors caught inside each Try are logged through
' AppSettings.SaveTextToFile and turned into Nothing, an empty string or False. A save takes its
' serial from NextDocNoUnfrmRqstHRHOD while LL_UNIFORMREQUESTHDR is locked, and CheckDataExists
' and SearchGridInfoUniformRequestHRHOD read those rows back by serial.
Imports System.Diagnostics.Contracts
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.IO
Imports System.Data

Partial Public Class LaundryDAL

#Region "Uniform Request for HR HOD"

    ''' <summary>
    ''' Returns EM_CODE, EMC_NAME and EMC_ALIAS for employees matching the optional filters, or
    ''' Nothing on error. Every filter is appended with AND after the base WHERE. OLE DB binds each
    ''' ? by position in the order values are added, so parameters must be added in the same order
    ''' as their placeholders.
    ''' </summary>
    Function Getemployees(Optional DeptCode As String = "", Optional sfilter As String = "", Optional desig As String = "") As DataTable
        Dim appset As New AppSettings
        Dim dtEmployee As DataTable
        Dim objConnection As OleDbConnection
        Dim objCommand As New OleDbCommand
        objConnection = New OleDbConnection
        Dim Sqlstr2 As String = ""
        dtEmployee = New DataTable
        Try
            ' Default query, also used for any desig other than hr or hod: active employees whose
            ' status is not R, with a NULL status counted as S.
            Sqlstr2 = "select EM_CODE, EMC_NAME,EMC_ALIAS from EMPLOYMAST  WHERE (UPPER (EML_ACTIVE) <> 'F' AND UPPER (NVL(EMC_RES_SUS_STATUS,'S')) <> 'R') "
            If desig.Length > 0 Then
                If desig.Trim.ToLower = "hr" Then
                    Sqlstr2 = "select EM_CODE, EMC_NAME,EMC_ALIAS from EMPLOYMAST  WHERE (UPPER (EML_ACTIVE) <> 'F' AND UPPER (NVL(EMC_RES_SUS_STATUS,'S')) <> 'R') "
                ElseIf desig.Trim.ToLower = "hod" Then
                    ' The hod query lists employees linked through reg_user to at least one
                    ' AP_RIGHTS row, and DISTINCT drops repeats that come from several rights
                    ' rows. Its columns carry the E. and R. aliases, which is why the code filter
                    ' below adds E. for hod.
                    Sqlstr2 = "select distinct R.EM_CODE EM_CODE,E.EMC_ALIAS, E.EMC_NAME EMC_NAME from AP_RIGHTS A, reg_user R,  EMPLOYMAST E where A.USID=R.USID and  R.EM_CODE=E.EM_CODE and (upper(E.EML_ACTIVE)='T' or upper(E.EMC_RES_SUS_STATUS)<>'R') "
                End If
            End If
            If sfilter.Length > 0 Then
                ' Name and code are both matched as a contains search on upper-cased text.
                ' Example: sfilter "ab" binds "%AB%" to both placeholders.
                Sqlstr2 += " and (upper(EMC_NAME) like ? "
                Sqlstr2 += "  OR UPPER (" & If(desig.Trim.ToLower = "hod", "E.", "") & "EM_CODE) LIKE ?) "
                objCommand.Parameters.AddWithValue("?", "%" & sfilter.ToUpper & "%")
                objCommand.Parameters.AddWithValue("?", "%" & sfilter.ToUpper & "%")
            End If
            If DeptCode.Length > 0 Then
                ' Department is a prefix match: DeptCode "ic" binds "IC%", so it matches IC and
                ' ICU alike.
                Sqlstr2 += " and upper(DP_CODE) like ?"
                objCommand.Parameters.AddWithValue("?", DeptCode.ToUpper & "%")
            End If
            Sqlstr2 += " order by EMC_NAME"
            ' Except for hod, the ordered query is wrapped so that ROWNUM cuts it after sorting,
            ' which gives the first 50 rows by name. The hod list has no cap.
            If desig.Trim.ToLower <> "hod" Then Sqlstr2 = "SELECT * FROM (" & Sqlstr2 & ") WHERE ROWNUM <= 50"
            objConnection.ConnectionString = appset.GetPayrollConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            objCommand.CommandText = Sqlstr2

            Using dr As OleDbDataReader = objCommand.ExecuteReader()
                dtEmployee.Load(dr)
            End Using
            Return dtEmployee
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one more than the highest URN_SERIAL as text, or "1" when the table is empty,
    ''' because NVL replaces the NULL MAX. Example: a highest serial of 41 gives "42". It runs on
    ''' its own connection, outside any caller's transaction.
    ''' </summary>
    Public Function NextDocNoUnfrmRqstHRHOD(Optional ByVal numLength As Integer = 4) As String
        Dim appset As New AppSettings
        Dim dtDeptFilter As DataTable
        Dim objConnection As OleDbConnection
        Dim objCommand As New OleDbCommand
        objConnection = New OleDbConnection
        Dim NextDoc As String
        Dim Sqlstr As String = ""
        NextDoc = ""
        dtDeptFilter = New DataTable
        Try
            objConnection.ConnectionString = appset.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            Sqlstr = "Select (NVL(Max(URN_SERIAL)+1,1)) NextDocNo from LL_UNIFORMREQUESTHDR"
            objCommand.CommandText = Sqlstr
            NextDoc = objCommand.ExecuteScalar
            Return NextDoc
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the table picked by RequestedFrom has at least one row with the given
    ''' serial. An empty RequestedFrom skips the query and returns False. The Nothing returned on
    ''' error becomes False in this Boolean function, so a failure reads the same as a missing row.
    ''' </summary>
    Function CheckDataExists(ByVal serialno As Integer, Optional ByVal RequestedFrom As String = "") As Boolean
        Dim appset As New AppSettings
        Dim objConnection As OleDbConnection
        Dim objCommand As New OleDbCommand
        objConnection = New OleDbConnection
        Dim Sqlstr As String = ""
        Dim CountData As Integer = 0
        Dim dataexists As Boolean = False
        Try
            objConnection.ConnectionString = appset.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            If RequestedFrom.Length > 0 Then
                ' Each key selects a different header table and serial column.
                Select Case RequestedFrom
                    Case "uniformRequestHRHODheader"
                        Sqlstr = " Select count(*) from  LL_UNIFORMREQUESTHDR where URN_SERIAL=" & serialno
                    Case "uniformCollectionWashing"
                        Sqlstr = " Select count(*) from  LL_UNIFORM_CW_HDR where UCWN_SERIAL=" & serialno
                    Case "DressMakingRequestTailorHDR"
                        Sqlstr = " Select count(*) from  LL_DressMakingRequestHDR where DMRN_SERIAL=" & serialno
                    Case "UniformIssueReturnVendorHDR"
                        Sqlstr = " Select count(*) from  LL_UnifromIRVendorHDR where UIRVN_SERIAL=" & serialno
                End Select
                objCommand.CommandText = Sqlstr
                CountData = objCommand.ExecuteScalar
            End If
            If CountData > 0 Then
                dataexists = True
            End If
            Return dataexists
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a request and returns True. It returns the string "Item Issued" when Oracle reports
    ''' that a changed or removed detail line is still referenced, and False on any other error. A
    ''' currentaction of "goForAdd", compared without case or outer spaces, creates a new header and
    ''' its lines. Any other value edits an existing request line by line. All statements run in one
    ''' transaction.
    ''' </summary>
    Function InsertLLuniformRequestHRHOD(ByVal _LLuniformRequestHRHODhdrDto As LLuniformRequestHRHODhdrDto, currentaction As String) As Object
        Dim appset As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim OraTrans As OleDbTransaction

        Dim SqlStr, DeptCode As String

        SqlStr = ""
        DeptCode = ""

        ' The connection is opened before the Try, so a failure to open reaches the caller instead
        ' of returning False.
        objConnection.ConnectionString = appset.GetConnectionString
        objConnection.Open()
        objCommand.Connection = objConnection

        Try
            If String.Compare(currentaction.ToLower.Trim, "goForAdd".ToLower.Trim) = 0 Then
                OraTrans = objConnection.BeginTransaction
                objCommand.Transaction = OraTrans
                ' The exclusive lock lets other sessions query the header table but blocks their
                ' changes until this transaction commits or rolls back. Another save waits at this
                ' same statement, so it cannot read the same highest serial.
                objCommand.CommandText = "LOCK TABLE LL_UNIFORMREQUESTHDR IN EXCLUSIVE MODE"
                objCommand.ExecuteNonQuery()
                _LLuniformRequestHRHODhdrDto.SerialNo = NextDocNoUnfrmRqstHRHOD(5)
                ' The new serial doubles as the reference number, and both are written back into
                ' the DTO, so the caller can read them after the save.
                _LLuniformRequestHRHODhdrDto.ReferenceNo = _LLuniformRequestHRHODhdrDto.SerialNo

                SqlStr = "insert into LL_UNIFORMREQUESTHDR(URN_SERIAL,URN_REFNO,URD_REFDATE,URC_US_CODE,URC_DS_CODE,URC_REQUESTED_BY,URC_REMARKS,URC_REQUESTED_BY_TYPE,MH_CODE) values("
                SqlStr += _LLuniformRequestHRHODhdrDto.SerialNo & ", "
                SqlStr += _LLuniformRequestHRHODhdrDto.ReferenceNo & ", "
                ' Stores the reference date's day together with the server's current time of day.
                SqlStr += "to_date('" & _LLuniformRequestHRHODhdrDto.ReferenceDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                SqlStr += "?, "
                ' DeptCode is still the empty string set above, so URC_DS_CODE gets '', which
                ' Oracle stores as NULL.
                SqlStr += "'" & DeptCode & "', "
                SqlStr += "?, "
                SqlStr += "?, "
                SqlStr += "?,?)"
                objCommand.CommandText = SqlStr
                objCommand.Parameters.Clear()
                ' Values bind in placeholder order: user code, requester, remarks, requester type
                ' and the session's HoCode. Prefixing "" turns a Nothing value into an empty
                ' string.
                objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODhdrDto.UserCode)
                objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODhdrDto.UsercodeHRorHOD)
                objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODhdrDto.Remarks)
                objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODhdrDto.WhetherHRorHOD)
                objCommand.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))
                objCommand.ExecuteNonQuery()
                SqlStr = ""
                ' Every line is inserted under the new header serial, not under each line's own
                ' SerialNoFRMhdr.
                For Each _LLuniformRequestHRHODdtlDto As LLuniformRequestHRHODdtlDto In _LLuniformRequestHRHODhdrDto.UnfrmRqstList
                    SqlStr = "insert into LL_UNIFORMREQUESTDTL(URN_SERIAL,URN_LIST_SERIAL,URC_DP_CODE,URC_US_CODE,URC_ITEM_CODE,URC_ITEM_QTY,MH_CODE) values("
                    SqlStr += _LLuniformRequestHRHODhdrDto.SerialNo & ", "
                    SqlStr += _LLuniformRequestHRHODdtlDto.ListOrderSerial & ", "
                    SqlStr += "?, "
                    SqlStr += "?, "
                    SqlStr += "?, "
                    SqlStr += _LLuniformRequestHRHODdtlDto.Qty & ",?)"
                    objCommand.CommandText = SqlStr
                    objCommand.Parameters.Clear()
                    objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODdtlDto.DepartmentCode)
                    objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODdtlDto.EmployeeCode)
                    objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODdtlDto.ItemCode)
                    objCommand.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))
                    objCommand.ExecuteNonQuery()
                    SqlStr = ""
                Next
            Else
                OraTrans = objConnection.BeginTransaction
                objCommand.Transaction = OraTrans
                ' Remarks are rewritten only when the DTO carries a value. Nothing leaves the
                ' stored remark unchanged.
                If _LLuniformRequestHRHODhdrDto.Remarks IsNot Nothing Then
                    SqlStr = "update LL_UNIFORMREQUESTHDR set URC_REMARKS=? where URN_SERIAL=" & _LLuniformRequestHRHODhdrDto.SerialNo
                    objCommand.CommandText = SqlStr
                    objCommand.Parameters.Clear()
                    objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODhdrDto.Remarks)
                    objCommand.ExecuteNonQuery()
                End If

                SqlStr = ""
                SqlStr = ""
                For Each _LLuniformRequestHRHODdtlDto In _LLuniformRequestHRHODhdrDto.UnfrmRqstList
                    With _LLuniformRequestHRHODdtlDto
                        objCommand.Parameters.Clear()
                        ' Each line's flags pick its statement. With neither flag set, the line is
                        ' inserted as new. EditMode alone updates it by header serial and list
                        ' serial. RemoveMode deletes it whatever EditMode says.
                        If .EditMode = False AndAlso .RemoveMode = False Then
                            ' This insert lists MH_CODE before URC_ITEM_QTY, unlike the add path,
                            ' so the fourth parameter is HoCode and the quantity goes into the SQL
                            ' text.
                            SqlStr = "insert into LL_UNIFORMREQUESTDTL(URN_SERIAL,URN_LIST_SERIAL,URC_DP_CODE,URC_US_CODE,URC_ITEM_CODE,MH_CODE,URC_ITEM_QTY) values("
                            SqlStr += _LLuniformRequestHRHODdtlDto.SerialNoFRMhdr & ", "
                            SqlStr += _LLuniformRequestHRHODdtlDto.ListOrderSerial & ", "
                            SqlStr += "?, "
                            SqlStr += "?, "
                            SqlStr += "?, "
                            SqlStr += "?,"
                            SqlStr += _LLuniformRequestHRHODdtlDto.Qty & ")"
                            objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODdtlDto.DepartmentCode)
                            objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODdtlDto.EmployeeCode)
                            objCommand.Parameters.AddWithValue("?", "" & _LLuniformRequestHRHODdtlDto.ItemCode)
                            objCommand.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))
                        ElseIf .RemoveMode = False Then
                            ' Only the three codes are bound. The quantity and both key serials
                            ' are written into the text, and MH_CODE stays as stored.
                            SqlStr = "UPDATE LL_UNIFORMREQUESTDTL SET "
                            SqlStr += " URC_DP_CODE=?, "
                            SqlStr += " URC_US_CODE = ?, "
                            SqlStr += " URC_ITEM_CODE=?, "
                            SqlStr += " URC_ITEM_QTY=" & .Qty & ""
                            SqlStr += " WHERE URN_SERIAL=" & .SerialNoFRMhdr & " "
                            SqlStr += " AND URN_LIST_SERIAL=" & .ListOrderSerial & " "
                            objCommand.Parameters.AddWithValue("?", "" & .DepartmentCode)
                            objCommand.Parameters.AddWithValue("?", "" & .EmployeeCode)
                            objCommand.Parameters.AddWithValue("?", "" & .ItemCode)
                        Else
                            SqlStr = "DELETE FROM  LL_UNIFORMREQUESTDTL  "
                            SqlStr += " WHERE URN_SERIAL=" & .SerialNoFRMhdr & " "
                            SqlStr += " AND URN_LIST_SERIAL=" & .ListOrderSerial & " "
                        End If
                    End With

                    ' Parameters were cleared at the top of the With block, so a delete runs with
                    ' none bound.
                    objCommand.CommandText = SqlStr
                    objCommand.ExecuteNonQuery()
                    SqlStr = ""
                Next
            End If
            OraTrans.Commit()

            objConnection.Close()
            Return True
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rolling back undoes the header and every detail change made in this save.
            If OraTrans IsNot Nothing Then OraTrans.Rollback()
            'Reports ITEM ISSUED when a request whose item was already handed over to the user gets modified/deleted
            If ex.Message.Contains("ORA-02292: integrity constraint (SYSATRO.FK_LL_UI_URDTL_DPCODE)") Then
                Return "Item Issued"
            Else
                Return False
            End If

        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a quoted, comma-separated list of every distinct DP_CODE in EMPLOYMAST for use inside
    ''' an SQL IN list. Example: codes A and B give "'A', 'B', ", and trimming then dropping the
    ''' last comma turns that into "'A', 'B'". No rows give "", and so does an error.
    ''' </summary>
    Function GetEligibleDepartments() As String
        Dim appset As New AppSettings
        Dim dtbldept As DataTable
        Dim objConnection As OleDbConnection
        Dim objCommand As New OleDbCommand
        objConnection = New OleDbConnection
        Dim Sqlstr As String = ""
        dtbldept = New DataTable
        Dim DeptList As String = ""
        Try
            objConnection.ConnectionString = appset.GetPayrollConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            Sqlstr = "select distinct DP_CODE from EMPLOYMAST"

            objCommand.CommandText = Sqlstr
            Using dr As OleDbDataReader = objCommand.ExecuteReader()
                dtbldept.Load(dr)
            End Using
            If dtbldept.Rows.Count > 0 Then
                For i As Integer = 0 To dtbldept.Rows.Count - 1
                    DeptList += "'" & dtbldept.Rows(i)("DP_CODE") & "', "
                Next
            End If
            DeptList = DeptList.Trim
            ' The trim has to come first, because the raw list ends in ", " and this check sees
            ' only the last character.
            If Right(DeptList, 1) = "," Then
                DeptList = Left(DeptList, Len(DeptList) - 1)
            End If
            Return DeptList
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one summary row per request header for the session's hospital, highest serial first,
    ''' or Nothing on error. Only headers with at least one detail line appear, because the tables
    ''' are joined by serial. The counts are of distinct departments, employees and item codes, and
    ''' TotalUniforms sums the quantities.
    ''' </summary>
    Function SearchGridInfoUniformRequestHRHOD(RefDT As Date, EntryDT As Date, HRorHOD As String, nameHRorHOD As String, docno As Integer) As DataTable
        Dim appset As New AppSettings
        Dim dtSearchResult As DataTable
        Dim objConnection As OleDbConnection
        Dim objCommand As New OleDbCommand
        objConnection = New OleDbConnection
        Dim Sqlstr As String = ""
        dtSearchResult = New DataTable
        Try

            objConnection.ConnectionString = appset.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            Sqlstr = "select LL_UNIFORMREQUESTHDR.URN_SERIAL DocNo, URC_REQUESTED_BY_TYPE ""HRHOD"", LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY " & _
                         """HRHODName"", count(distinct LL_UNIFORMREQUESTDTL.URC_DP_CODE) ""NoDepartments"",  count(distinct LL_UNIFORMREQUESTDTL.URC_US_CODE) ""NoEmployees""," & _
                         " count(distinct URC_ITEM_CODE)  ""NoUniformTypes""," & _
                         " sum(LL_UNIFORMREQUESTDTL.URC_ITEM_QTY) ""TotalUniforms"",  to_char(URD_REFDATE,'dd/mm/yyyy')  ""ReferenceDate"", to_char(URD_ENTDATE,'dd/mm/yyyy')   ""EntryDate"" " & _
                         " from LL_UNIFORMREQUESTHDR, LL_UNIFORMREQUESTDTL where " & _
                         " LL_UNIFORMREQUESTHDR.URN_SERIAL=LL_UNIFORMREQUESTDTL.URN_SERIAL"

            ' A Date set to Nothing holds its default value, so the range applies only when both
            ' dates are given. Both bounds test the entry date: RefDT starts the range at midnight
            ' and EntryDT ends it at 23:59:59, so both end days are included.
            If RefDT <> Nothing And EntryDT <> Nothing Then
                Sqlstr += " and (LL_UNIFORMREQUESTHDR.URD_ENTDATE >= to_date('" & RefDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and "
                Sqlstr += " LL_UNIFORMREQUESTHDR.URD_ENTDATE <= to_date('" & EntryDT.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))  "
            End If
            If nameHRorHOD <> "" Then
                Sqlstr += " AND "
                ' Any HRorHOD value other than HR filters on HOD. The output of GetEligibleNames
                ' is placed inside the IN list as it is returned.
                If HRorHOD.ToString.ToUpper.Trim = "HR" Then
                    Sqlstr += "URC_REQUESTED_BY_TYPE='HR' and Upper(initcap(LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY)) in (" & GetEligibleNames(nameHRorHOD) & ")"
                Else
                    Sqlstr += "URC_REQUESTED_BY_TYPE='HOD' and Upper(initcap(LL_UNIFORMREQUESTHDR.URC_REQUESTED_BY)) in (" & GetEligibleNames(nameHRorHOD) & ")"
                End If
            End If
            ' A docno of zero or less leaves out the serial filter.
            If docno > 0 Then
                Sqlstr += " AND "
                Sqlstr += "LL_UNIFORMREQUESTHDR.URN_SERIAL = " & docno
            End If
            ' The hospital code is the only bound parameter, so this must stay the single ? in the
            ' text. The GROUP BY lists every non-aggregated header column the select uses.
            Sqlstr += " AND LL_UNIFORMREQUESTHDR.MH_CODE=? " & " group by  LL_UNIFORMREQUESTHDR.URN_SERIAL, URC_REQUESTED_BY_TYPE, URC_REQUESTED_BY,URD_REFDATE,URD_ENTDATE  Order by  LL_UNIFORMREQUESTHDR.URN_SERIAL desc"
            objCommand.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))

            objCommand.CommandText = Sqlstr
            Using dr As OleDbDataReader = objCommand.ExecuteReader()
                dtSearchResult.Load(dr)
            End Using
            Return dtSearchResult
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns EMC_NAME for the trimmed employee code from the payroll database, matching only
    ''' employees who are active or whose status is not R. When no row matches, ExecuteScalar gives
    ''' Nothing and the function returns Nothing, the same as on error.
    ''' </summary>
    Function EmpNameVIAempCode(Optional ByVal EmpCode As String = "") As String
        Dim appset As New AppSettings
        Dim dtempList As DataTable
        Dim objConnection As OleDbConnection
        Dim objCommand As New OleDbCommand
        objConnection = New OleDbConnection
        Dim Sqlstr As String = ""
        Dim StrEmpName As String = ""
        dtempList = New DataTable
        Try
            objConnection.ConnectionString = appset.GetPayrollConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            Sqlstr = "select EMC_NAME from employmast where (upper(EML_ACTIVE)='T' or upper(EMC_RES_SUS_STATUS)<>'R') and EM_CODE=?"
            objCommand.Parameters.AddWithValue("?", EmpCode.ToString.Trim)
            objCommand.CommandText = Sqlstr
            StrEmpName = objCommand.ExecuteScalar
            Return StrEmpName
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

#End Region

End Class
