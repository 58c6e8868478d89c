' Reads discharge data for inpatients through OLE DB: multi-dosage medicine rows, emergency and
' department phone numbers, doctor types, department doctor lists, MLC serial numbers, other
' advice and employee names. It also claims or releases a user's hold on a discharge record. Each
' method opens its own connection from AppSettings and builds SQL text with positional '?'
' parameters bound in marker order. It then loads the reader into a DataTable or reads a scalar,
' and disposes the command and connection in Finally. Every method except GetEmployeName first
' stores AppSettings.GetClinicalUser() in the shared sClinicalUser field. Errors are logged
' through SaveTextToFile. Most methods then return Nothing, LoadDepartmentDoctorsList rethrows,
' and GetEmployeName returns an empty string.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Web
Imports System.Reflection


Imports Cylaza.Sysatro.CAS.Utils
Imports Cylaza.Sysatro.CAS.Utils.AppSettings
Imports System.Data.SqlClient


Partial Public Class IPDischargeDAL

#Region "clinical"

    ''' <summary>
    ''' Returns the dosage rows for one inpatient and one discharge serial, joined to the dosage
    ''' master for the frequency text and FM code, optionally narrowed to one item; on any error the
    ''' failure is logged and Nothing is returned, so callers must test for it.
    ''' </summary>
    Public Function GetDischargeMedicineMultiDosageDt(_ipNo As String, DrSlno As String, Optional ItemCode As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim objOleCon As New OleDbConnection
        Dim objOleCmd As New OleDbCommand
        Dim dtData As New DataTable
        Dim strSql As String

        Try
            ' Stored in the class-level field shared with the other methods, then concatenated
            ' directly before table names with no separator added.
            sClinicalUser = objAppSettings.GetClinicalUser()

            objOleCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleCon.Open()
            objOleCmd.Connection = objOleCon

            strSql = " SELECT A.DMN_SLNO as DmnSlno, "
            strSql += "       A.DMN_DSSLNO as DsSlno, "
            strSql += "       A.DMC_PTNO as PtNo, "
            strSql += "       A.DMC_DOCODE as DoCode, "
            strSql += "       A.DMC_ITCODE as ItemCode, "
            strSql += "       B.DSC_DESC as ItemMultiFreq, "
            strSql += "       A.DMN_DSCODE as ItemMultiFreqCode, "
            strSql += "       B.FM_CODE as ItemMultiFMCode, "
            strSql += "       A.DMC_PERIODTYPE as ItemMultiPeriodDays, "
            strSql += "       A.DMN_ORDER as DmnOrder, "
            strSql += "       A.DMC_IPNO as IpNO, "
            strSql += "       A.DMN_DAYS as ItemMultiPeriod, "
            ' A NULL dose comes back as the text '0' rather than DBNull.
            strSql += "       nvl(A.DMN_DOSE,'0')  as ItemMultiDose"
            strSql += "  FROM " & sClinicalUser & "DISCHARGEMULTIDOSAGE A," & sClinicalUser & "dosagemast B"
            ' Inner join: a dosage row whose DMN_DSCODE has no match in the dosage master is left
            ' out of the result.
            strSql += "   WHERE A.DMN_DSCODE=B.DS_CODE"
            strSql += "   AND A.DMC_IPNO=?"
            ' OLE DB binds '?' markers by position, not by name, so values must be added in the
            ' same order as the markers appear in the text; appending "" turns a Nothing argument
            ' into an empty string.
            objOleCmd.Parameters.AddWithValue("?", _ipNo & "")
            strSql += "   AND A.DMN_DSSLNO=?"
            objOleCmd.Parameters.AddWithValue("?", DrSlno & "")

            ' The item filter is appended last, so its value is also added last and stays third in
            ' positional order; with an empty or Nothing ItemCode every item for the serial is
            ' returned.
            If Not String.IsNullOrEmpty(ItemCode) Then
                strSql += "   AND A.DMC_ITCODE=?"
                objOleCmd.Parameters.AddWithValue("?", ItemCode)
            End If

            ' Sorts by the select alias, giving rows in DMN_SLNO order.
            strSql += "   ORDER BY DmnSlno "

            objOleCmd.CommandText = strSql

            ' DataTable.Load consumes the whole reader before the Using block closes it, so the
            ' table stays usable after the connection is disposed.
            Using drMulti As OleDbDataReader = objOleCmd.ExecuteReader
                dtData.Load(drMulti)
            End Using


            objOleCon.Close()

            Return dtData

        Catch ex As Exception
            ' Logs the declaring class, method name, exception message and current request URL;
            ' the URL is read from HttpContext, so this path expects to run inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleCmd.Dispose()
            objOleCon.Dispose()
        End Try


    End Function

    'YTA0029
    Public Function GetEmergencyContactNo() As DataTable
        ' Reads EMERGENCY_PHNO and cpc_dsfootertext from the clinicalparam row for the hospital
        ' code held in session key "hoCode"; an unknown code gives an empty table and an error
        ' gives Nothing.
        Dim dt As New DataTable()
        Dim appset As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim sql As String = ""
        Try
            cn.ConnectionString = appset.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sClinicalUser = appset.GetClinicalUser()

            sql = "SELECT EMERGENCY_PHNO,cpc_dsfootertext from " & sClinicalUser & "clinicalparam where MH_CODE=? "
            cmd.CommandText = sql
            ' A missing session value is bound as an empty string rather than Nothing.
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")

            Using drOle As OleDbDataReader = cmd.ExecuteReader
                dt.Load(drOle)
            End Using


            Dim dtBO As DataTable = dt

            Return dtBO
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")


            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    'YTA0029
    Public Function GetEmergencyDepartmentContactNo(docode As String) As DataTable
        ' For one doctor code, returns the phone number of the department behind the doctor's
        ' speciality, together with one string listing every phone number of departments of type
        ' 'C'; an error gives Nothing.
        Dim dt As New DataTable()
        Dim appset As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim sql As String = ""
        Try
            cn.ConnectionString = appset.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sClinicalUser = appset.GetClinicalUser()

            sql = "select DPN_PHONENO DEPARTMENTPHONE,("
            ' The uncorrelated subquery builds a comma-separated list: each phone is wrapped as
            ' <x>n</x> in ascending order, closing tags are removed, opening tags become commas
            ' and SUBSTR from 2 drops the leading comma. For phones 111 and 222:
            ' <x>111</x><x>222</x>, then <x>111<x>222, then ,111,222, then 111,222.
            sql = sql + "        SELECT SUBSTR (REPLACE (REPLACE (XMLAGG (XMLELEMENT (""x"", DPN_PHONENO) ORDER BY DPN_PHONENO),'</x>'),'<x>',','),2)  "
            ' Grouping the filtered rows by their single type value yields one group, so the
            ' subquery returns one value, repeated on every output row; with no such departments
            ' it returns NULL.
            sql = sql + "  FROM department where DPC_DPTYPE='C' GROUP BY DPC_DPTYPE"
            sql = sql + ") EMERGENCY  "
            ' Doctor to speciality to department are inner joins, so a doctor code with no
            ' speciality or department gives an empty table.
            sql = sql + " from department,speciality,doctor where doctor.sp_code=speciality.sp_code and speciality.DP_CODE= department.DP_CODE and doctor.do_code=?"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("?", docode & "")

            Using drOle As OleDbDataReader = cmd.ExecuteReader
                dt.Load(drOle)
            End Using


            Dim dtBO As DataTable = dt

            Return dtBO
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")


            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    'YTA0029
    Public Function GetDoctype(ByVal dtcode As String) As DataTable
        ' Looks up the DTC_DESC text for one doctor type code; no match gives an empty table and
        ' an error gives Nothing.
        Dim dt As New DataTable()
        Dim appset As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim sql As String = ""
        Try
            cn.ConnectionString = appset.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sClinicalUser = appset.GetClinicalUser()

            sql = "SELECT DTC_DESC from doctype where DT_CODE=? "

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("?", dtcode & "")

            Using drOle As OleDbDataReader = cmd.ExecuteReader
                dt.Load(drOle)
            End Using


            Dim dtBO As DataTable = dt

            Return dtBO
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")


            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    'YTA0030
    Public Function LoadDepartmentDoctorsList(DsSlno As Long, Ipno As String, Optional DeptSettingsOnly As String = "N") As DataTable
        ' Returns the doctors for one inpatient and discharge serial, ordered by department rank
        ' and then doctor rank. With DeptSettingsOnly "Y" each row is the main doctor recorded in
        ' DEPTSETTINGS; with any other value the rows are the doctors attached to that main
        ' doctor's list in SPECDOCMST and SPECDOCDET. Unlike most methods here, an error is logged
        ' and then rethrown.
        Dim objAppSettings As New AppSettings
        Dim objOleCon As New OleDbConnection
        Dim objOleCmd As New OleDbCommand
        Dim dtData As New DataTable
        Dim dtData1 As New DataTable
        Dim strSql As String = ""
        Try
            objOleCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleCon.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            objOleCmd.Connection = objOleCon
            '----check DS_SLNo is in DEPTSETTINGS table for main doctor and select all the associated doctors    
            If DeptSettingsOnly = "Y" Then
                ' Here A is the main doctor itself, so ASSTDOC_NAME and DOC_QUAL come from that
                ' doctor and DocRank repeats the department RANK; DISTINCT removes repeated rows
                ' the join produces.
                strSql = " SELECT Distinct DEPTSETTINGS.IP_NO,DEPTSETTINGS.MAINDOC_NAME,DEPTSETTINGS.SPC_DESC,DEPTSETTINGS.RANK,DEPTSETTINGS.LEFTRIGHT,DEPTSETTINGS.DS_SLNO,"
                strSql += " A.DO_CODE,A.DOC_NAME ASSTDOC_NAME,"
                strSql += " DEPTSETTINGS.RANK DocRank,A.DOC_QUAL MainDocQual,"
                strSql += " A.DOC_QUAL DOC_QUAL, doctype.DTC_DESC "

                strSql += " FROM  " & sClinicalUser & " DEPTSETTINGS,Doctor A,Speciality,doctype "

                strSql += " WHERE DEPTSETTINGS.IP_NO = ? "
                ' DsSlno is a Long, so it is written into the text as digits inside quotes; only
                ' IP_NO uses a '?' parameter.
                strSql += " AND DEPTSETTINGS.DS_SLNO = '" & DsSlno & "' "
                strSql += " AND  A.DO_CODE = DEPTSETTINGS.MAINDO_CODE and A.dt_code=doctype.dt_code "
                strSql += " ORDER BY DEPTSETTINGS.RANK ASC, DocRank ASC "
            Else
                strSql = " SELECT Distinct DEPTSETTINGS.IP_NO,DEPTSETTINGS.MAINDOC_NAME,DEPTSETTINGS.SPC_DESC,DEPTSETTINGS.RANK,DEPTSETTINGS.LEFTRIGHT,DEPTSETTINGS.DS_SLNO,"
                strSql += " A.DO_CODE,A.DOC_NAME ASSTDOC_NAME,"
                ' DocRank is the doctor's rank inside the main doctor's list and orders doctors
                ' within each department rank.
                strSql += " SPECDOCDET.SDC_RANK DocRank,SPECDOCMST.DOC_QUAL MainDocQual,"
                ' A qualification stored on the list entry wins over the doctor's own; the scalar
                ' subquery yields NULL when the doctor has no matching doctor type, instead of
                ' dropping the row.
                strSql += " NVL(SPECDOCDET.DOC_QUAL,A.DOC_QUAL) DOC_QUAL,(select doctype.DTC_DESC From Doctype where Doctype.DT_CODE = A.DT_CODE) DTC_DESC "

                strSql += " FROM  " & sClinicalUser & " DEPTSETTINGS,SPECDOCDET,SPECDOCMST,Doctor A,Speciality "

                ' SPECDOCMST rows are matched to the department by DEPT_CODE and to the main
                ' doctor by MAINDO_CODE, so only the main doctor's own list for that department is
                ' used.
                strSql += " WHERE DEPTSETTINGS.DEPT_CODE = SPECDOCMST.DP_CODE "
                strSql += " AND DEPTSETTINGS.IP_NO = ? "
                strSql += " AND DEPTSETTINGS.DS_SLNO = '" & DsSlno & "' "
                strSql += " AND  A.DO_CODE = SPECDOCDET.DO_CODE(+) "
                strSql += " AND specdocmst.SDN_SLNO = specdocdet.SDN_SLNO "
                strSql += " AND DEPTSETTINGS.MAINDO_CODE=SPECDOCMST.DO_CODE"
                strSql += " ORDER BY DEPTSETTINGS.RANK ASC, DocRank ASC "
            End If
            objOleCmd.CommandText = strSql
            ' Added once after either branch is built, since each text has exactly one '?' marker,
            ' the IP_NO test.
            objOleCmd.Parameters.AddWithValue("?", Ipno & "")
            Using rdrDepDoctorList As OleDbDataReader = objOleCmd.ExecuteReader
                dtData1.Load(rdrDepDoctorList)
            End Using

            Dim dtDocInfo As DataTable = dtData1

            Return dtDocInfo
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The caught exception is kept as InnerException, so the database error still reaches
            ' the caller.
            Throw New Exception("Failed to Load Load Department Doctors List", ex)
        Finally
            objOleCmd.Dispose()
            objOleCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns ML_slno from the mlcentry row for an inpatient, a patient and the session's hospital
    ''' code, as MLCslno with '0' in place of NULL; no matching row gives an empty table, an error
    ''' gives Nothing.
    ''' </summary>
    Public Function GetMLCNO(ByVal ptno As String, ByVal ipno As String) As DataTable
        Dim dt As New DataTable()
        Dim appset As New AppSettings
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim cn As OleDbConnection = New OleDbConnection()
        Dim sql As String = ""
        Try
            cn.ConnectionString = appset.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sClinicalUser = appset.GetClinicalUser()

            sql = "select NVL(ML_slno,'0') MLCslno from mlcentry where mlc_ipno=? and pt_no=?" + " and MLC_MHCODE=? "

            cmd.CommandText = sql
            ' Bound in marker order: IP number, then patient number, then session "hoCode",
            ' matching mlc_ipno, pt_no and MLC_MHCODE.
            cmd.Parameters.AddWithValue("?", ipno & "")
            cmd.Parameters.AddWithValue("?", ptno & "")
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode") & "")

            Using drOle As OleDbDataReader = cmd.ExecuteReader
                dt.Load(drOle)
            End Using


            Dim dtBO As DataTable = dt

            Return dtBO
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")


            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the category, medicine and remark columns of DISCHARGEOTHERMEDICINE for one
    ''' discharge serial in OTHER_SLNO order; an error gives Nothing.
    ''' </summary>
    Public Function LoadDischargeOtherAdvice(Dsslno As Long) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objOleCon As New OleDbConnection
        Dim objOleCmd As New OleDbCommand
        Dim dtData As New DataTable
        Dim dtData1 As New DataTable
        Dim strSql As String = ""
        Try
            objOleCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleCon.Open()

            sClinicalUser = objAppSettings.GetClinicalUser
            objOleCmd.Connection = objOleCon


            strSql = " SELECT DISCHARGEOTHERMEDICINE.OTHER_CAT, "
            strSql += " DISCHARGEOTHERMEDICINE.OTHER_MED,DISCHARGEOTHERMEDICINE.OTHER_REM "
            strSql += "  FROM " + sClinicalUser + "DISCHARGEOTHERMEDICINE "
            ' Dsslno is a Long, so it is appended as plain digits without quotes; this query binds
            ' no parameters.
            strSql += "       where DISCHARGEOTHERMEDICINE.DS_SLNO = " & Dsslno
            strSql += "  order by DISCHARGEOTHERMEDICINE.OTHER_SLNO"

            objOleCmd.CommandText = strSql
            Using rdrDepDoctorList As OleDbDataReader = objOleCmd.ExecuteReader
                dtData1.Load(rdrDepDoctorList)
            End Using

            Dim dtDocInfo As DataTable = dtData1

            Return dtDocInfo
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleCmd.Dispose()
            objOleCon.Dispose()
        End Try
    End Function



    ''' <summary>
    ''' Returns one employee name with any recorded salutation in front; an error gives an empty
    ''' string.
    ''' </summary>
    Public Function GetEmployeName(Optional EmCode As String = "") As String
        Dim objAppSettings As New AppSettings
        Dim objOleCon As New OleDbConnection
        Dim objOleCmd As New OleDbCommand
        Dim dtData As New DataTable
        Dim strEmp As String
        Try
            ' Uses GetPayrollConnectionString rather than the clinical connection string used by
            ' the other methods.
            objOleCon.ConnectionString = objAppSettings.GetPayrollConnectionString()
            objOleCon.Open()
            objOleCmd.Connection = objOleCon

            ' A NULL salutation, or one stored as exactly 'N', leaves the bare name; one without a
            ' '.' gets a dot inserted, and one already containing a '.' is joined directly.
            ' Salutation Dr and name X give Dr.X; Dr. and X also give Dr.X.
            Dim strSql As String = "SELECT DECODE(NVL(REG_SALUT.SALUTATION,'N'),'N',emc_name,decode(instr(REG_SALUT.SALUTATION,'.'),0,REG_SALUT.SALUTATION || '.' || emc_name,REG_SALUT.SALUTATION || emc_name)) emc_name,"
            strSql += "  employmast.em_code FROM"
            strSql += "  employmast,"
            strSql += "  REGimast,"
            strSql += "  REG_SALUT "
            strSql += " WHERE"
            ' Both (+) outer joins keep employees who have no REGimast row or no salutation, so
            ' they still appear with their bare name.
            strSql += " employmast.emc_alias=REGimast.EMP_NO(+) "
            strSql += " AND REGimast.salut_id =REG_SALUT.salut_id(+) "
            ' Without an EmCode no filter is added and ExecuteScalar takes the name from the first
            ' row the database returns.
            If EmCode <> "" Then
                strSql += " and EM_CODE =?"
                objOleCmd.Parameters.AddWithValue("?", EmCode)
            End If
            objOleCmd.CommandText = strSql
            ' ExecuteScalar returns the first column of the first row, emc_name; a DBNull name
            ' becomes an empty string.
            strEmp = IIf(IsDBNull(objOleCmd.ExecuteScalar), "", objOleCmd.ExecuteScalar)

            Return strEmp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            objOleCon.Close()
            objOleCmd.Dispose()
            objOleCon.Dispose()
        End Try
    End Function

    ' Retrieving the Discharge Opened User
    Public Function CheckDSOpenUser(PatientNo As String, Optional ByVal IPNo As String = "", Optional ByVal _CvSlno As String = ".", Optional ByVal Type As String = "") As DataTable
        ' Claims or releases a hold on one discharge record keyed by patient number, IP number and
        ' CvSlno, inside one transaction. With Type empty it claims: if the record already names a
        ' user that row is returned, otherwise the session user is recorded and an empty table is
        ' returned. With any other Type it releases the hold only if the session user owns it. An
        ' error rolls back and returns Nothing.
        Dim objAppSettings As New AppSettings
        Dim objOleCon As New OleDbConnection, objOleCmd As New OleDbCommand
        Dim dsUserdata As New DataTable
        Dim strOpentdata As String
        Dim objOleTrans As OleDbTransaction


        Dim strSql As String = ""

        Try
            objOleCon.ConnectionString = objAppSettings.GetConnectionString()
            objOleCon.Open()
            objOleCmd.Connection = objOleCon
            sClinicalUser = objAppSettings.GetClinicalUser()
            objOleTrans = objOleCon.BeginTransaction
            objOleCmd.Transaction = objOleTrans
            ' An empty serial is turned into ".", so callers that pass "" and callers that omit
            ' the argument address the same row.
            If _CvSlno = "" Then _CvSlno = "."
            If Type = "" Then
                ' Held until Commit or Rollback, so only one claim at a time reads and writes.
                objOleCmd.CommandText = "LOCK TABLE " & sClinicalUser & "DISCHARGEUSER IN EXCLUSIVE MODE"
                objOleCmd.ExecuteNonQuery()
                ' A NULL USER_OPEN reads as 'X', the value the code treats as free; the users
                ' outer join supplies the holder's real name, falling back to USC_NAME, and keeps
                ' the row when the code has no users entry.
                strSql = "select nvl(USER_OPEN,'X') USER_OPEN,nvl(USC_REALNAME,USC_NAME) UserName from " & sClinicalUser & "DISCHARGEUSER,users where "
                strSql = strSql + " DISCHARGEUSER.USER_OPEN=users.Us_Code(+) and  pt_no=? and ip_no=? and cv_slno=?"
                objOleCmd.CommandText = strSql
                objOleCmd.Parameters.Clear()
                objOleCmd.Parameters.AddWithValue("?", PatientNo & "")
                objOleCmd.Parameters.AddWithValue("?", IPNo & "")
                objOleCmd.Parameters.AddWithValue("?", _CvSlno & "")
                Using rdrUserDt As OleDbDataReader = objOleCmd.ExecuteReader
                    dsUserdata.Load(rdrUserDt)
                End Using
                If dsUserdata.Rows.Count > 0 Then
                    ' Any holder other than 'X' is returned, including the session user's own
                    ' code, so a caller that finds a row must compare USER_OPEN itself to tell its
                    ' own hold from another user's.
                    If dsUserdata.Rows(0)("USER_OPEN") <> "X" Then
                        ' Returns before Commit. Only the table lock and the select have run in this
                        ' transaction; disposing the connection in Finally rolls back and frees the lock.
                        Return dsUserdata
                    Else
                        ' The row exists but is free, so the session "UserCode" is written into
                        ' it.
                        strSql = "UPDATE " & sClinicalUser & "DISCHARGEUSER SET USER_OPEN=? " _
                                 & " where pt_no=? and ip_no=? and cv_slno=?"
                        objOleCmd.CommandText = strSql
                        objOleCmd.Parameters.Clear()
                        objOleCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                        objOleCmd.Parameters.AddWithValue("?", PatientNo & "")
                        objOleCmd.Parameters.AddWithValue("?", IPNo & "")
                        objOleCmd.Parameters.AddWithValue("?", _CvSlno & "")
                        objOleCmd.ExecuteNonQuery()
                    End If
                Else
                    ' No row exists yet for this key, so one is created already held by the
                    ' session user.
                    strSql = "INSERT INTO " & sClinicalUser & "DISCHARGEUSER(PT_NO, IP_NO, USER_OPEN,cv_slno) " _
                             & "VALUES(?,?,?,?)"
                    objOleCmd.CommandText = strSql
                    objOleCmd.Parameters.Clear()
                    objOleCmd.Parameters.AddWithValue("?", PatientNo & "")
                    objOleCmd.Parameters.AddWithValue("?", IPNo & "")
                    objOleCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("UserCode") & "")
                    objOleCmd.Parameters.AddWithValue("?", _CvSlno & "")
                    objOleCmd.ExecuteNonQuery()
                End If
            Else
                ' Release path: no table lock is taken here; the current holder is read and
                ' cleared only when it matches session "UserCode", so another user's hold is left
                ' in place.
                strSql = "select  USER_OPEN from " & sClinicalUser & "DISCHARGEUSER where "
                strSql = strSql + "  pt_no=? and ip_no=? and cv_slno=?"
                objOleCmd.CommandText = strSql
                objOleCmd.Parameters.Clear()
                objOleCmd.Parameters.AddWithValue("?", PatientNo & "")
                objOleCmd.Parameters.AddWithValue("?", IPNo & "")
                objOleCmd.Parameters.AddWithValue("?", _CvSlno & "")
                ' A missing row or a NULL holder becomes an empty string through the
                ' concatenation.
                strOpentdata = objOleCmd.ExecuteScalar & ""
                If strOpentdata = HttpContext.Current.Session("UserCode") Then
                    ' Oracle stores '' as NULL, so the next claim reads this holder as 'X' and
                    ' treats the record as free.
                    strSql = "UPDATE " & sClinicalUser & "DISCHARGEUSER SET USER_OPEN=''  where pt_no=? and ip_no=? and cv_slno=?"
                    objOleCmd.CommandText = strSql
                    objOleCmd.Parameters.Clear()
                    objOleCmd.Parameters.AddWithValue("?", PatientNo & "")
                    objOleCmd.Parameters.AddWithValue("?", IPNo & "")
                    objOleCmd.Parameters.AddWithValue("?", _CvSlno & "")
                    objOleCmd.ExecuteNonQuery()
                End If
            End If
            ' Commit writes the claim or release and frees the table lock taken in the claim path.
            objOleTrans.Commit()
            objOleCon.Close()

            ' Clear removes rows but keeps columns, so a successful claim returns an empty table
            ' with the select's schema; in the release path the table was never loaded and has no
            ' columns.
            dsUserdata.Clear()
            Return dsUserdata
        Catch ex As Exception
            ' Undoes whatever part of the claim or release ran before the failure.
            If objOleTrans IsNot Nothing Then objOleTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleCmd.Dispose()
            objOleCon.Dispose()
        End Try
    End Function

#End Region

End Class
