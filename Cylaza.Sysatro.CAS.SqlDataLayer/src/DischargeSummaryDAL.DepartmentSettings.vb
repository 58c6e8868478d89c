' Reads and saves the departments and doctors attached to a discharge summary, keyed by IP number
' and by optional CV and TR serials. Each method opens its own OleDb connection from AppSettings
' and reloads the class-level sClinicalUser prefix, which is prepended to the clinical tables in
' the SQL. SQL text is built by concatenation with positional ? placeholders, and the results are
' loaded into a DataTable. Some methods treat an empty CV or TR serial as IS NULL, and others drop
' that filter. SaveDepartment replaces the saved rows for one scope inside a transaction. On
' failure every method logs through SaveTextToFile instead of throwing.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class DischargeSummaryDAL
    ''' <summary>
    ''' Builds the department list for the hospital code held in session key "HoCOde", from
    ''' DEPTDOCTORS joined to department, speciality and doctor. It lists main doctors, and also
    ''' assistants when the hospital's DS_ASST flag is 'Y'.
    ''' </summary>
    Public Function GetDepartmentDetails(ByVal ip_no As String, Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal mhCode As String = "") As DataTable
        Dim appset As New AppSettings
        Dim readConnection As OleDbConnection
        Dim command As OleDbCommand = New OleDbCommand()
        readConnection = New OleDbConnection()
        Dim frmdt As DataTable = New DataTable
        Dim str As String = ""
        Dim dsSlno As Integer = 0
        Dim Headstr As String = ""
        Try
            ' The connection string and clinical prefix are read fresh on every call. The Finally
            ' block disposes the connection whether or not the query succeeds.
            readConnection.ConnectionString = appset.GetConnectionString()
            readConnection.Open()
            command.Connection = readConnection

            ' sClinicalUser is a shared field that every method overwrites before it builds SQL.
            ' It is prepended verbatim to table names such as dischargesummary, so whatever it
            ' holds becomes part of each table reference.
            sClinicalUser = appset.GetClinicalUser

            ' nvl(max(...),0) makes the scalar 0 rather than NULL when no summary matches. Filters
            ' are appended only for nonempty arguments. OleDb binds each ? by position, so the
            ' AddWithValue calls must follow the same order as the clauses.
            str = "Select nvl(max(ds_slno),0) ds_slno From " & sClinicalUser & "dischargesummary Where  "
            If ip_no.Length > 0 Then
                str = str & " IP_NO= ?"
                command.Parameters.AddWithValue("ip_no", ip_no)
            End If
            If CVSlno.Length > 0 Then
                str = str & " and  CV_SLNO=?"
                command.Parameters.AddWithValue("cv_slno", CVSlno)
            End If
            If TrSlno.Length > 0 Then
                str = str & " and TR_SLNO=? "
                command.Parameters.AddWithValue("tr_slno", TrSlno)
            End If
            command.CommandText = str
            dsSlno = command.ExecuteScalar
            ' Parameters must be cleared before the command is reused. Otherwise leftover values
            ' would bind by position to the next query's placeholders.
            command.Parameters.Clear()

            ' DS_ASST is a per-hospital flag that decides whether assistants are listed. nvl turns
            ' a NULL flag into 'N', so only an explicit 'Y' selects the union branch.
            str = "select nvl(DS_ASST,'N') DS_ASST from " & sClinicalUser & "clinicalparam where MH_CODE=?"
            command.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("HoCOde")))
            command.CommandText = str
            Headstr = command.ExecuteScalar
            command.Parameters.Clear()

            If Headstr = "Y" Then

                ' The first half returns each department's main doctor tagged Type_Head_Asst 1.
                ' The second half returns assistants tagged 2, excluding rows where the assistant
                ' is the main doctor. The session code is bound once for each half, in the order
                ' the ? marks appear.
                str = "Select distinct department.dp_code,  department.dpc_Desc,DEPTDOCTORS.MAINDOC_NAME,DEPTDOCTORS.PREP_DOCCODE AS DO_CODE , speciality.spc_desc , 1 Type_Head_Asst ,DEPTDOCTORS.MAINDOC_QUAL qual "
                str = str & "From department, " & sClinicalUser & "DEPTDOCTORS,doctor,speciality "
                str = str & " Where DEPTDOCTORS.Dept_Code = department.DP_CODE and department.dp_code= speciality.DP_CODE   and speciality.SP_CODE=doctor.SP_CODE and doctor.DO_CODE=DEPTDOCTORS.PREP_DOCCODE  and DEPTDOCTORS.DPC_MHCODE=? and dpc_status = 'Y'  "
                command.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("HoCOde")))
                str = str & "  union "
                str = str & "Select distinct department.dp_code, department.dpc_Desc,DEPTDOCTORS.ASSTDOC_NAME,DEPTDOCTORS.DO_CODE , speciality.spc_desc, 2 Type_Head_Asst ,DEPTDOCTORS.DOC_QUAL  qual  "
                str = str & "From department, " & sClinicalUser & "DEPTDOCTORS,doctor,speciality "
                ' order by 2,6,3 sorts by column position: department description, then type, then
                ' doctor name. For example, within one department the head row (1) comes before
                ' its assistant rows (2).
                str = str & " Where DEPTDOCTORS.Dept_Code = department.DP_CODE and department.dp_code= speciality.DP_CODE   and speciality.SP_CODE=doctor.SP_CODE and doctor.DO_CODE=DEPTDOCTORS.PREP_DOCCODE  and dpc_status = 'Y' and DEPTDOCTORS.DPC_MHCODE=?  and DEPTDOCTORS.PREP_DOCCODE<>DEPTDOCTORS.DO_CODE order by  2,6,3 "
                command.Parameters.AddWithValue("mh_code2", Convert.ToString(HttpContext.Current.Session("HoCOde")))
            Else
                ' Without assistants, only the head rows are returned, sorted by department
                ' description.
                str = "Select distinct department.dp_code,  department.dpc_Desc,DEPTDOCTORS.MAINDOC_NAME,DEPTDOCTORS.PREP_DOCCODE AS DO_CODE , speciality.spc_desc , 1 Type_Head_Asst ,DEPTDOCTORS.MAINDOC_QUAL qual  "
                str = str & "From department, " & sClinicalUser & "DEPTDOCTORS,doctor,speciality "
                str = str & " Where DEPTDOCTORS.Dept_Code = department.DP_CODE and department.dp_code= speciality.DP_CODE  and speciality.SP_CODE=doctor.SP_CODE and doctor.DO_CODE=DEPTDOCTORS.PREP_DOCCODE  and DEPTDOCTORS.DPC_MHCODE=? and dpc_status = 'Y'  order by dpc_Desc "
                command.Parameters.AddWithValue("mh_code", Convert.ToString(HttpContext.Current.Session("HoCOde")))

            End If


            command.CommandText = str
            ' DataTable.Load consumes the whole reader. The Using block closes the reader before
            ' the connection is closed.
            Using reader As OleDbDataReader = command.ExecuteReader()
                frmdt.Load(reader)
            End Using
            readConnection.Close()
            Return frmdt
        Catch ex As Exception
            ' Errors are logged with the method name and request URL and are not rethrown. No
            ' Return runs on this path, so the function yields Nothing and callers must check for
            ' it.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
        Finally
            command.Dispose()
            readConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Has the same shape as GetDepartmentDetails, but takes main doctors from specdocmst and
    ''' assistants from specdocdet, adds a rank column and skips doctors whose doc_status is not
    ''' 'Y'. An empty CV or TR argument matches a NULL column instead of removing the filter.
    ''' </summary>
    Public Function GetDepartmentdtls(ByVal ip_no As String, Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal mhCode As String = "") As DataTable
        Dim appset As New AppSettings
        Dim readConnection As OleDbConnection
        Dim command As OleDbCommand = New OleDbCommand()
        readConnection = New OleDbConnection()
        Dim frmdt As DataTable = New DataTable
        Dim str As String = ""
        Dim dsSlno As Integer = 0
        Dim Headstr As String = ""
        Try
            readConnection.ConnectionString = appset.GetConnectionString()
            readConnection.Open()
            command.Connection = readConnection

            sClinicalUser = appset.GetClinicalUser

            str = "Select nvl(max(ds_slno),0) ds_slno From " & sClinicalUser & "dischargesummary Where  "
            If ip_no.Length > 0 Then
                str = str & " IP_NO= ?"
                command.Parameters.AddWithValue("ip_no", ip_no)
            End If
            If CVSlno.Length > 0 Then
                str = str & " and  CV_SLNO=?"
                command.Parameters.AddWithValue("cv_slno", CVSlno)
            Else
                ' For example, ip "A1" with CV "" and TR "7" builds IP_NO=? and CV_SLNO is null
                ' and TR_SLNO=?, and binds two parameters.
                str = str & " and  CV_SLNO is null "
            End If
            If TrSlno.Length > 0 Then
                str = str & " and TR_SLNO=? "
                command.Parameters.AddWithValue("tr_slno", TrSlno)
            Else
                str = str & " and TR_SLNO is null "
            End If
            command.CommandText = str
            dsSlno = command.ExecuteScalar
            command.Parameters.Clear()
            ' A hospital code in session overrides the mhCode argument. The argument is used only
            ' when the session holds no value.
            If HttpContext.Current.Session("HoCOde") IsNot Nothing Then
                mhCode = HttpContext.Current.Session("HoCOde").ToString()
            End If
            str = "select nvl(DS_ASST,'N') DS_ASST from " & sClinicalUser & "clinicalparam where MH_CODE=?"
            ' If(mhCode,"") passes an empty string instead of Nothing when mhCode has no value.
            command.Parameters.AddWithValue("mh_code", If(mhCode, ""))
            command.CommandText = str
            Headstr = command.ExecuteScalar
            command.Parameters.Clear()

            If Headstr = "Y" Then


                ' The main doctor's name comes from a scalar subquery on doctor, and the rank
                ' comes from the specdocdet row matching on sdn_slno and do_code. (+) is Oracle
                ' outer-join syntax.
                str = " Select distinct d.dp_code,  d.dpc_Desc,(Select doc_name from doctor where do_code=B.do_code )MAINDOC_NAME,b.do_code, s.spc_desc ,1 Type_Head_Asst ,b.doc_qual qual,f.SDC_RANK rank  "
                str = str & " From department d, specdocmst b,doctor a,speciality s,specdocdet f "
                str = str & " Where b.dp_code = d.DP_CODE and d.dp_code = s.DP_CODE and s.SP_CODE = a.SP_CODE and a.DO_CODE=b.do_code(+) and "
                str = str & " b.sdn_slno  = f.sdn_slno AND b.do_code  =f.do_code and "
                str = str & " b.sdc_mhcode=? and dpc_status = 'Y' and a.doc_status='Y' "
                command.Parameters.AddWithValue("mh_code", If(mhCode, ""))
                str = str & " union "
                ' This half selects specdocdet doctors that differ from the specdocmst main doctor
                ' with the same sdn_slno, tags them 2 and keeps their own rank. Sorting by 2,6,3
                ' places each department's main doctor before its assistants.
                str = str & " Select distinct d.dp_code, d.dpc_Desc,(Select doc_name from doctor where do_code=B.do_code )ASSTDOC_NAME,b.DO_CODE , s.spc_desc, 2 Type_Head_Asst ,b.DOC_QUAL  qual,b.SDC_RANK rank  "
                str = str & " From department d, specdocdet b,doctor a,speciality s,specdocmst c"
                str = str & " Where b.dp_code = d.DP_CODE And d.dp_code = s.DP_CODE and s.SP_CODE = a.SP_CODE and a.DO_CODE=b.do_code(+) and b.sdc_mhcode=? and dpc_status = 'Y' and a.doc_status='Y' and b.do_code<>c.do_code and b.sdn_slno = c.sdn_slno order by  2,6,3 "
                command.Parameters.AddWithValue("mh_code2", If(mhCode, ""))

            Else


                ' Rank is the constant 0 here, so the column set still matches the head branch.
                str = " Select distinct d.dp_code,  d.dpc_Desc,(Select doc_name from doctor where do_code=B.do_code )MAINDOC_NAME,b.do_code, s.spc_desc , 1 Type_Head_Asst ,b.doc_qual qual,0 rank "
                str = str & " From department d, specdocmst b,doctor a,speciality s"
                str = str & " Where b.dp_code = d.DP_CODE and d.dp_code = s.DP_CODE and s.SP_CODE = a.SP_CODE and a.DO_CODE=b.do_code(+) and b.sdc_mhcode=? and dpc_status = 'Y' and a.doc_status='Y'  order by dpc_Desc "
                command.Parameters.AddWithValue("mh_code", If(mhCode, ""))
            End If

            command.CommandText = str
            Using reader As OleDbDataReader = command.ExecuteReader()
                frmdt.Load(reader)
            End Using
            readConnection.Close()
            Return frmdt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
        Finally
            command.Dispose()
            readConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every DEPTSETTINGS column for an admission. An empty CV or TR argument omits that
    ''' filter instead of requiring NULL, so saved rows for any serial of the IP match.
    ''' </summary>
    Public Function GetDepartmentSettings(ByVal ip_no As String, Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal mhCode As String = "") As DataTable
        Dim appset As New AppSettings
        Dim readConnection As OleDbConnection
        Dim command As OleDbCommand = New OleDbCommand()
        readConnection = New OleDbConnection()
        Dim frmdt As DataTable = New DataTable
        Dim dt As DataTable = New DataTable
        Dim str As String = ""
        Try
            readConnection.ConnectionString = appset.GetConnectionString()
            readConnection.Open()
            command.Connection = readConnection

            sClinicalUser = appset.GetClinicalUser

            str = str & " select * from " & sClinicalUser & "DEPTSETTINGS where  "
            If ip_no.Length > 0 Then
                str = str & " IP_NO= ?"
                command.Parameters.AddWithValue("ip_no", ip_no)
            End If
            If CVSlno.Length > 0 Then
                str = str & " and  CV_SLNO=?"
                command.Parameters.AddWithValue("cv_slno", CVSlno)
            End If
            If TrSlno.Length > 0 Then
                str = str & " and TR_SLNO=? "
                command.Parameters.AddWithValue("tr_slno", TrSlno)
            End If
            command.CommandText = str
            Using reader As OleDbDataReader = command.ExecuteReader()
                frmdt.Load(reader)
            End Using
            readConnection.Close()
            Return frmdt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
        Finally
            command.Dispose()
            readConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the saved settings joined to doctor on MAINDO_CODE, so rows whose main doctor is not
    ''' active are left out. The aliases dp_code and MAINDOC_NAME reuse the names produced by
    ''' GetDepartmentdtls. An empty CV or TR argument matches NULL.
    ''' </summary>
    Public Function GetDepartmentStngs(ByVal ip_no As String, Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal mhCode As String = "") As DataTable
        Dim appset As New AppSettings
        Dim readConnection As OleDbConnection
        Dim command As OleDbCommand = New OleDbCommand()
        readConnection = New OleDbConnection()
        Dim frmdt As DataTable = New DataTable
        Dim dt As DataTable = New DataTable
        Dim str As String = ""
        Try
            readConnection.ConnectionString = appset.GetConnectionString()
            readConnection.Open()
            command.Connection = readConnection

            sClinicalUser = appset.GetClinicalUser


            str = str & "select c.code, c.pt_no,c.ip_no,c.DEPT_CODE dp_code,c.dpc_desc,a.doc_name MAINDOC_NAME,a.do_code as maindo_code,"
            str = str & " c.spc_desc,c.rank,c.leftright, c.head_asst, a.doc_qual, c.DSC_MHCODE sdc_mhcode, c.cv_slno, c.do_code, c.ds_slno, c.tr_slno"
            str = str & " from " & sClinicalUser & "DEPTSETTINGS c,doctor a"
            str = str & " where A.DOC_STATUS='Y' AND A.DO_CODE = c.MAINDO_CODE "
            If ip_no.Length > 0 Then
                str = str & " and c.IP_NO= ?"
                command.Parameters.AddWithValue("ip_no", ip_no)
            End If
            If CVSlno.Length > 0 Then
                str = str & " and  c.CV_SLNO=?"
                command.Parameters.AddWithValue("cv_slno", CVSlno)
            Else
                ' This uses the same IS NULL convention as SaveDepartment, so it reads back
                ' exactly the scope that SaveDepartment replaced.
                str = str & " and  c.CV_SLNO is null "
            End If
            If TrSlno.Length > 0 Then
                str = str & " and c.TR_SLNO=? "
                command.Parameters.AddWithValue("tr_slno", TrSlno)
            Else
                str = str & " and c.TR_SLNO is null "
            End If
            command.CommandText = str
            Using reader As OleDbDataReader = command.ExecuteReader()
                frmdt.Load(reader)
            End Using
            readConnection.Close()
            Return frmdt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
        Finally
            command.Dispose()
            readConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every Doctorsettings row for an admission. It uses the same omit-when-empty
    ''' filtering as GetDepartmentSettings.
    ''' </summary>
    Public Function GetDoctorSettings(ByVal ip_no As String, Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "") As DataTable
        Dim appset As New AppSettings
        Dim readConnection As OleDbConnection
        Dim command As OleDbCommand = New OleDbCommand()
        readConnection = New OleDbConnection()
        Dim frmdt As DataTable = New DataTable
        Dim dt As DataTable = New DataTable
        Dim str As String = ""
        Try
            readConnection.ConnectionString = appset.GetConnectionString()
            readConnection.Open()
            command.Connection = readConnection

            sClinicalUser = appset.GetClinicalUser

            str = str & " select * from " & sClinicalUser & "Doctorsettings where  "
            If ip_no.Length > 0 Then
                str = str & " IP_NO= ?"
                command.Parameters.AddWithValue("ip_no", ip_no)
            End If
            If CVSlno.Length > 0 Then
                str = str & " and  CV_SLNO=?"
                command.Parameters.AddWithValue("cv_slno", CVSlno)
            End If
            If TrSlno.Length > 0 Then
                str = str & " and TR_SLNO=? "
                command.Parameters.AddWithValue("tr_slno", TrSlno)
            End If
            command.CommandText = str
            Using reader As OleDbDataReader = command.ExecuteReader()
                frmdt.Load(reader)
            End Using
            readConnection.Close()
            Return frmdt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
        Finally
            command.Dispose()
            readConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the department settings for one scope (IP, CV serial, TR serial). It deletes the
    ''' existing rows, then inserts one row per DTO. Returns True after commit, or False after
    ''' rollback and logging.
    ''' </summary>
    Public Function SaveDepartment(ByVal _disApprovaldto As List(Of DischargeSummaryDto), ByVal PtNo As String, ByVal ip_no As String, Optional ByVal CVSLno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal Mode As String = "") As Boolean
        Dim appset As New AppSettings
        Dim writeTransaction As System.Data.OleDb.OleDbTransaction
        Dim command As OleDbCommand = New OleDbCommand
        Dim VL_Slno As Long
        Dim frmdt As DataTable = New DataTable
        Dim csub As New ClassDbFunctions
        Dim str As String = ""
        Dim Updatestr As String = ""
        Dim writeConnection As New OleDbConnection
        Dim dsSlno As Integer = 0
        Dim ds As Integer = 0
        Try
            writeConnection.ConnectionString = appset.GetConnectionString()
            writeConnection.Open()
            command.Connection = writeConnection
            sClinicalUser = appset.GetClinicalUser()
            ' Everything after this runs inside the transaction. Each max(code) lookup therefore
            ' sees rows inserted earlier in the loop, and a failure undoes the delete as well.
            writeTransaction = writeConnection.BeginTransaction
            command.Transaction = writeTransaction

            ' The latest discharge-summary serial for this scope is written into ds_slno on every
            ' inserted row.
            str = "Select max(ds_slno) From " & sClinicalUser & "dischargesummary Where  "
            If ip_no.Length > 0 Then
                str = str & " IP_NO= ?"
                command.Parameters.AddWithValue("ip_no", ip_no)
            End If
            If CVSLno.Length > 0 Then
                str = str & " and  CV_SLNO=?"
                command.Parameters.AddWithValue("cv_slno", CVSLno)
            Else
                str = str & " and  CV_SLNO is null"
            End If
            If TrSlno.Length > 0 Then
                str = str & " and TR_SLNO=? "
                command.Parameters.AddWithValue("tr_slno", TrSlno)
            Else
                str = str & " and TR_SLNO is null"
            End If
            command.CommandText = str
            dsSlno = command.ExecuteScalar
            command.Parameters.Clear()

            ' The delete uses the same empty-means-IS-NULL scope as the lookup. Only rows for this
            ' exact CV/TR combination are removed, and rows of other serials for the same IP stay.
            str = "delete from " & sClinicalUser & "deptsettings WHERE "
            If ip_no.Length > 0 Then
                str = str & " IP_NO= ?"
                command.Parameters.AddWithValue("ip_no", ip_no)
            End If
            If CVSLno.Length > 0 Then
                str = str & " and  CV_SLNO=?"
                command.Parameters.AddWithValue("cv_slno", CVSLno)
            Else
                str = str & " and  CV_SLNO is null"
            End If
            If TrSlno.Length > 0 Then
                str = str & " and TR_SLNO=? "
                command.Parameters.AddWithValue("tr_slno", TrSlno)
            Else
                str = str & " and TR_SLNO is null"
            End If
            command.CommandText = str
            command.ExecuteNonQuery()
            command.Parameters.Clear()

            Dim Lr As String = ""
            For Each ddto As DischargeSummaryDto In _disApprovaldto
                ' Val reads the leading number of Rank. Odd ranks go LEFT and even ranks go RIGHT.
                ' For example, "3" gives 3 Mod 2 = 1, so LEFT, and "4" gives RIGHT. A non-numeric
                ' Rank gives 0, so RIGHT.
                If Val(ddto.Rank) Mod 2 = 0 Then
                    Lr = "RIGHT"
                Else
                    Lr = "LEFT"
                End If
                ' The code is max(code)+1 over all rows for this IP, not just this scope, so
                ' numbering continues past rows that the delete kept. For example, an existing max
                ' of 5 gives 6 to the first DTO and 7 to the second. With no rows, nvl gives 0, so
                ' the first code is 1.
                str = "Select nvl(max(code),0) code from " & sClinicalUser & "deptsettings where ip_no=?"
                command.Parameters.Clear()
                command.Parameters.AddWithValue("ip_no", ip_no)

                command.CommandText = str
                VL_Slno = command.ExecuteScalar + 1
                ' There are sixteen columns and sixteen ? placeholders. The AddWithValue calls
                ' below must stay in exactly this column order because binding is positional.
                str = "INSERT INTO " & sClinicalUser & "DEPTSETTINGS(CODE,PT_NO,IP_NO,DEPT_CODE,DPC_DESC,MAINDOC_NAME,MAINDO_CODE,SPC_DESC,RANK,LEFTRIGHT,HEAD_ASST,Qual_Head_Asst,cv_slno,ds_slno,tr_slno,DSC_MHCODE) VALUES ( "
                str = str & "?,?,?,?,?,"
                str = str & "?,?,?,?,"
                str = str & "?,?,?,?,?,"
                str = str & "?,?)"
                command.Parameters.Clear()
                ' Code and ds_slno are bound as strings, while rank is bound as the numeric result
                ' of Val.
                command.Parameters.AddWithValue("code", CStr(VL_Slno))
                command.Parameters.AddWithValue("pt_no", If(PtNo, ""))
                command.Parameters.AddWithValue("ip_no", ip_no)
                command.Parameters.AddWithValue("dept_code", Trim(ddto.DepartmentCode))
                command.Parameters.AddWithValue("dpc_desc", Trim(ddto.DeptDesc))
                command.Parameters.AddWithValue("maindoc_name", Trim(ddto.MainDoctoName))
                command.Parameters.AddWithValue("maindo_code", Trim(ddto.mainDoctCode))
                command.Parameters.AddWithValue("spc_desc", Trim(ddto.spcDesc))
                command.Parameters.AddWithValue("rank", Val(ddto.Rank))
                command.Parameters.AddWithValue("leftright", Lr)
                command.Parameters.AddWithValue("head_asst", Trim(ddto.TypeHeadAsst))
                command.Parameters.AddWithValue("qual_head_asst", Trim(ddto.QualHeadAsst))
                command.Parameters.AddWithValue("cv_slno", CVSLno)
                command.Parameters.AddWithValue("ds_slno", CStr(dsSlno))
                command.Parameters.AddWithValue("tr_slno", TrSlno)
                ' The hospital code saved on each row comes from session, the same source the
                ' department queries filter on.
                command.Parameters.AddWithValue("dsc_mhcode", Convert.ToString(HttpContext.Current.Session("HoCode")))
                command.CommandText = str
                command.ExecuteNonQuery()
            Next
            writeTransaction.Commit()
            writeConnection.Close()
            Return True
        Catch ex As Exception
            ' writeTransaction is still Nothing if the failure happened before BeginTransaction,
            ' such as when opening the connection fails. That is why it is checked before
            ' Rollback.
            If writeTransaction IsNot Nothing Then writeTransaction.Rollback()
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return False
        Finally
            command.Dispose()
            writeConnection.Dispose()
        End Try
    End Function

End Class
