' Reads doctor lookup data from the database: doctors of a department or speciality, hidden-doctor
' codes, a doctor's speciality flag or department, leave records, signatures, name-filtered doctor
' lists and consulting rooms scheduled for a day. Each method opens its own connection from
' AppSettings, builds SQL text, binds values (by position with "?" for OLE DB, by name for the
' Oracle client), then either loads a DataTable or reads one scalar. Command and connection are
' disposed in Finally on both paths. Several methods assign the shared sClinicalUser field from
' AppSettings just before using it as a table-name prefix. On failure every method logs through
' SaveTextToFile with the current request URL and throws a wrapping Exception, so all of them
' expect to run inside a web request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web

Partial Public Class DoctorDAL

#Region "Declaration"

#End Region

#Region "Methods"


    ''' <summary>
    ''' Picks one of three queries. If DpCode is given, it reads deptdoctors by DEPT_CODE and
    ''' ignores docode. Otherwise it first looks up docode's speciality and lists that speciality's
    ''' doctors. With sNewDeptSettings "Y" the list comes from the SPECDOCMST/SPECDOCDET head and
    ''' assistant tables; with anything else it comes from deptdoctors. Example: DpCode "" and a
    ''' doctor whose SP_CODE is S1, with the default "N", returns active deptdoctors rows with
    ''' spec_code S1, ordered by RANK.
    ''' </summary>
    Public Function GetDeptDoctors(ByVal docode As String, Optional DpCode As String = "", Optional sNewDeptSettings As String = "N") As DataTable
        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand()
        Dim _DtResult As New DataTable
        Dim sSpecCode As String
        Dim sCommand As String = ""

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()

            ' sClinicalUser is a class-level field shared with the other methods. It is refreshed
            ' here because the deptdoctors queries below use it as a prefix.
            sClinicalUser = _AppSettings.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection
            ' Passing Nothing for DpCode makes Trim throw. The catch block then logs the error and
            ' wraps it.
            If DpCode.Trim() = "" Then
                sCommand = "Select Sp_code from Doctor where do_code=?"
                _OleDbCommand.CommandText = sCommand
                _OleDbCommand.Parameters.AddWithValue("?", If(docode, ""))
                ' ExecuteScalar gives Nothing for an unknown doctor. The If(...) on the next binds
                ' then sends an empty string in place of the speciality code.
                sSpecCode = _OleDbCommand.ExecuteScalar
                ' The docode value must be cleared before the next statement is built. Otherwise
                ' it would fill that statement's first "?" marker, because OLE DB fills markers by
                ' position.
                _OleDbCommand.Parameters.Clear()


                If sNewDeptSettings = "Y" Then
                    ' Each row pairs the speciality head (MAINDOC_*) with one assistant from
                    ' SPECDOCDET. The two tables are linked by their shared SDN_SLNO. The
                    ' assistant's qualification falls back to the doctor record through NVL.
                    sCommand = "SELECT  SPECDOCMST.DO_CODE MAINDOC_CODE,SPECDOCDET.DO_CODE,A.DOC_NAME ASSTDOC_NAME,"
                    sCommand = sCommand & "  SPECDOCDET.SDC_RANK DocRank,SPECDOCMST.DOC_QUAL MAINDOC_QUAL,(select doc_name from doctor where do_code=SPECDOCMST.do_code) MAINDOC_NAME,"
                    sCommand = sCommand & "  NVL(SPECDOCDET.DOC_QUAL,A.DOC_QUAL) DOC_QUAL,(select doctype.DTC_DESC From Doctype where Doctype.DT_CODE = A.DT_CODE) DTC_DESC "
                    sCommand = sCommand & "  FROM   SPECDOCDET,SPECDOCMST,Doctor A"
                    ' The assistant must still belong to the same speciality in Doctor. The single
                    ' "?" is the head's speciality code.
                    sCommand = sCommand & "  WHERE  A.DO_CODE = SPECDOCDET.DO_CODE  AND A.SP_CODE = SPECDOCDET.SP_CODE and SPECDOCMST.SP_CODE=? "
                    sCommand = sCommand & "  AND specdocmst.SDN_SLNO = specdocdet.SDN_SLNO "
                    sCommand = sCommand & "  ORDER BY DocRank ASC "
                    _OleDbCommand.CommandText = sCommand
                    _OleDbCommand.Parameters.AddWithValue("?", If(sSpecCode, ""))
                Else
                    ' Only doctors with doc_status 'Y' are kept. The join drops deptdoctors rows
                    ' whose doctor record is missing.
                    sCommand = "Select * From " & sClinicalUser & "deptdoctors,doctor where  deptdoctors.do_code= doctor.do_code and doc_status='Y' and spec_code=? order by RANK"
                    _OleDbCommand.CommandText = sCommand
                    _OleDbCommand.Parameters.AddWithValue("?", If(sSpecCode, ""))
                End If
            Else
                ' This path needs no lookup, so only the one department value is bound.
                sCommand = "Select * From " & sClinicalUser & "deptdoctors,doctor where deptdoctors.do_code= doctor.do_code and doc_status='Y' and  DEPT_CODE=? order by RANK"
                _OleDbCommand.CommandText = sCommand
                _OleDbCommand.Parameters.AddWithValue("?", DpCode)
            End If


            ' The Using block closes the reader before the connection is closed below.
            Using dtrResult As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DtResult.Load(dtrResult)
            End Using

            _OleDbConnection.Close()
            Return _DtResult

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' The original error travels as InnerException. Callers see only this generic message
            ' at the top level.
            Throw New Exception("Failed to get GetDeptDoctors list.", ex)
        Finally
            ' This runs on both the success and failure paths. Disposing the connection also
            ' closes it when an exception skipped the Close above.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the DOCTORHIDESETTINGS doctor codes as one comma-joined string from Oracle's
    ''' WM_CONCAT aggregate. Example: rows D1, D2 and D3 with ExceptLoginDoctor "D2" give "D1,D3".
    ''' The order inside the string is not fixed by the query.
    ''' </summary>
    Public Function GetBlockedDoctors(Optional ByVal ExceptLoginDoctor As String = "") As String

        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand()
        Dim mylist As New List(Of UserGroupDto)
        Dim sResult As String = ""
        Dim sCommand As String = ""

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()
            _OleDbCommand.Connection = _OleDbConnection
            sCommand = "SELECT WM_CONCAT(DO_CODE) DO_CODES FROM  " & sClinicalUser & "DOCTORHIDESETTINGS "

            ' An empty code means no exclusion. Nothing would throw on Length and end in the catch
            ' block.
            If ExceptLoginDoctor.Length > 0 Then
                sCommand = sCommand & " WHERE DO_CODE<>?"
                _OleDbCommand.Parameters.AddWithValue("?", ExceptLoginDoctor)
            End If

            _OleDbCommand.CommandText = sCommand
            ' When no rows qualify, the aggregate returns null. The & "" turns that into "", so
            ' callers get an empty string rather than Nothing.
            sResult = _OleDbCommand.ExecuteScalar & ""
            _OleDbConnection.Close()
            Return sResult

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to get GetBlockedDoctors.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the SPC_COSULTDOCTOR flag of the doctor's speciality, or 'G' when that column is
    ''' null. An unknown or inactive doctor gives "".
    ''' </summary>
    Public Function GetDoctorSpeciality(ByVal DocCode As String) As String
        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand()

        Dim sResult As String = ""
        Dim sCommand As String = ""
        Dim sdoctorcon As String = ""

        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sCommand = " SELECT NVL(B.SPC_COSULTDOCTOR,'G') SPC_COSULTDOCTOR "
            sCommand = sCommand & "  FROM DOCTOR A, SPECIALITY B "
            sCommand = sCommand & " WHERE     A.SP_CODE = B.SP_CODE  "
            sCommand = sCommand & "       AND A.doc_status = 'Y' "
            ' A single bound value inside IN( ? ) acts as an equality test. A comma-separated
            ' DocCode is compared as one whole string and is not split.
            sCommand = sCommand & "       AND A.DO_CODE in( ? ) "
            _OleDbCommand.CommandText = sCommand
            _OleDbCommand.Parameters.AddWithValue("?", If(DocCode, ""))
            ' ExecuteScalar reads only the first column of the first row.
            sResult = _OleDbCommand.ExecuteScalar & ""

            Return sResult
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get GetDoctorSpeciality.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Follows doctor, then speciality, then department for one active doctor. It returns DP_CODE
    ''' when getDeptCode is True and the department description otherwise. A doctor who is missing,
    ''' inactive or whose speciality has no department gives "".
    ''' </summary>
    Public Function GetDoctorDepartment(ByVal DocCode As String, Optional ByVal getDeptCode As Boolean = False) As String
        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand()

        Dim sResult As String = ""
        Dim sCommand As String = ""
        Dim sdoctorcon As String = ""

        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            If (getDeptCode) Then
                sCommand = " SELECT DEPARTMENT.DP_CODE DeptCode"
            Else
                sCommand = " SELECT DEPARTMENT.DPC_DESC DepartmentName"
            End If

            sCommand = sCommand & " FROM DOCTOR, SPECIALITY, DEPARTMENT "
            sCommand = sCommand & " WHERE DOCTOR.SP_CODE = SPECIALITY.SP_CODE"
            sCommand = sCommand & " AND SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE"
            sCommand = sCommand & " AND DOCTOR.DOC_STATUS = 'Y' "
            sCommand = sCommand & " AND DOCTOR.DO_CODE = ? "


            _OleDbCommand.CommandText = sCommand
            _OleDbCommand.Parameters.AddWithValue("?", If(DocCode, ""))
            sResult = _OleDbCommand.ExecuteScalar & ""

            Return sResult
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get GetDoctorDepartment.", ex)
        Finally
            _OleDbCommand.Dispose()

            _OleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists every active doctor with department name and code, speciality code, doctor code and
    ''' name. The inner joins drop doctors whose speciality or department row is missing.
    ''' </summary>
    Public Function GetDoctorDepartment() As DataTable

        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand()

        Dim mylist As New List(Of UserGroupDto)
        Dim _DtResult As New DataTable
        Dim sCommand As String = ""

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()


            _OleDbCommand.Connection = _OleDbConnection


            sCommand = " SELECT DEPARTMENT.DPC_DESC DepartmentName,DEPARTMENT.DP_CODE DEPARTMENTCODE,SPECIALITY.SP_CODE SpecialityCode,DOCTOR.DO_CODE DocCode,DOCTOR.DOC_NAME"
            sCommand = sCommand & " FROM DOCTOR, SPECIALITY, DEPARTMENT "
            sCommand = sCommand & " WHERE DOCTOR.SP_CODE = SPECIALITY.SP_CODE"
            sCommand = sCommand & " AND SPECIALITY.DP_CODE = DEPARTMENT.DP_CODE"
            sCommand = sCommand & " AND DOCTOR.DOC_STATUS = 'Y' "
            _OleDbCommand.CommandText = sCommand

            Using dtrResult As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DtResult.Load(dtrResult)
            End Using


            _OleDbConnection.Close()
            Return _DtResult

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Doctor department.", ex)
        Finally
            _OleDbCommand.Dispose()

            _OleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists leave rows for the hospital held in session "HoCode", newest first and then by doctor
    ''' name. Doctor, department, speciality and session names are added through joins.
    ''' </summary>
    Public Function GetDoctorsLeave(Optional ByVal sFilterConditions As String = "") As DataTable

        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand()
        Dim mylist As New List(Of UserGroupDto)
        Dim _DtResult As New DataTable
        Dim sCommand As String = ""

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()

            _OleDbCommand.Connection = _OleDbConnection
            ' A.DO_DATE is part of the GROUP BY below, so each output row covers one date. On
            ' every row, LEAVEFROM and LEAVETO therefore show that same date.
            sCommand = sCommand & "SELECT to_char(MIN(A.DO_DATE),'dd/mm/yyyy') LEAVEFROM, to_char(MAX(A.DO_DATE),'dd/mm/yyyy') LEAVETO, "
            sCommand = sCommand & "         (Initcap(B.DOC_NAME)) DOCTOR, "
            sCommand = sCommand & "         (Initcap(C.DPC_DESC)) DEPARTMENT, "
            sCommand = sCommand & "         (C.DP_CODE) DEPARTMENT, "
            sCommand = sCommand & "         (Initcap(D.SPC_DESC)) SPECIALITY, "
            sCommand = sCommand & "         A.DO_DATE,"
            ' Gathers the session descriptions of a group into one comma list and trims the
            ' trailing comma. Example: Morning and Evening give "Morning,Evening".
            sCommand = sCommand & "         rtrim (xmlagg (xmlelement (e, Initcap(E.CSC_DESC) || ',')).extract ('//text()'), ',') CONSULTSESSION,"
            sCommand = sCommand & "    Initcap(A.DOC_REMARKS) as remarks "
            sCommand = sCommand & "FROM DOCLEAVE A, DOCTOR B, DEPARTMENT C, SPECIALITY D, CSESSION E "
            sCommand = sCommand & "WHERE  "
            sCommand = sCommand & "A.DO_CODE=B.DO_CODE AND "
            sCommand = sCommand & "A.CS_CODE=E.CS_CODE AND "
            sCommand = sCommand & "D.DP_CODE= C.DP_CODE AND "
            sCommand = sCommand & "B.SP_CODE= D.SP_CODE AND "
            sCommand = sCommand & "A.DOC_MHCODE= ?  "
            ' This is the only bound value. A missing session entry binds "". Any filter text
            ' added below must contain no "?" markers, or the values would no longer line up with
            ' the markers.
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))

            ' sFilterConditions is pasted into the SQL as-is, right after the hospital condition
            ' and before GROUP BY. It must begin with " AND ..." and end with a space, for example
            ' " AND A.DO_CODE='D1' ".
            If sFilterConditions.Length > 0 Then
                sCommand = sCommand & sFilterConditions
            End If


            ' Remarks and department code are part of the grouping key. The same doctor on the
            ' same date with different remarks therefore gives separate rows.
            sCommand = sCommand & "GROUP BY  A.DO_DATE,(A.DOC_REMARKS),(C.DP_CODE),(Initcap(B.DOC_NAME)),(Initcap(C.DPC_DESC)),(Initcap(D.SPC_DESC)) "

            sCommand = sCommand & "ORDER BY  MIN(A.DO_DATE) DESC,  Max(B.DOC_NAME) ASC  "
            _OleDbCommand.CommandText = sCommand

            Using dtrResult As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DtResult.Load(dtrResult)
            End Using


            _OleDbConnection.Close()
            Return _DtResult

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to get Doctor list.", ex)
        Finally
            _OleDbCommand.Dispose()

            _OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the SIG column for one doctor through System.Data.OracleClient, not OLE DB. It uses
    ''' the separate GetConnectionStringForFunc connection string and a named :docode parameter. A
    ''' doctor without a signature gives an empty table.
    ''' </summary>
    Public Function GetDoctorSignature(ByVal docode As String) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As Data.OracleClient.OracleCommand
        Dim _OleDbConnection As New Data.OracleClient.OracleConnection()
        _OleDbCommand = New Data.OracleClient.OracleCommand()

        Dim _DtResult As New DataTable
        Dim sSql As String = ""

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionStringForFunc()
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()

            _OleDbCommand.Connection = _OleDbConnection
            ' The SIGNATURE table is prefixed with sClinicalUser, which was assigned just above.
            sSql = "Select SIG From " & sClinicalUser & "SIGNATURE where  do_code=:docode"

            _OleDbCommand.CommandText = sSql
            ' With the Oracle client the parameter is matched by name, so position does not matter
            ' here.
            _OleDbCommand.Parameters.AddWithValue("docode", If(docode, ""))
            Using dtrResult As Data.OracleClient.OracleDataReader = _OleDbCommand.ExecuteReader
                _DtResult.Load(dtrResult)
            End Using

            _OleDbConnection.Close()
            Return _DtResult

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to get GetDoctorSignature.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs the same SIG lookup as GetDoctorSignature, but over OLE DB with a positional "?". The
    ''' SIGNATURE table name here carries no sClinicalUser prefix.
    ''' </summary>
    Public Function GetDoctorSignatureforInvst(ByVal docode As String) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand()

        Dim _DtResult As New DataTable
        Dim sSql As String = ""

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()

            _OleDbCommand.Connection = _OleDbConnection
            sSql = "Select SIG From SIGNATURE where  do_code=?"

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("?", If(docode, ""))
            Using dtrResult As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DtResult.Load(dtrResult)
            End Using

            _OleDbConnection.Close()
            Return _DtResult

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to get GetDoctorSignatureforInvst.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active doctors as DoCode and DocName, sorted by name. The query text and its bound
    ''' values depend only on Filter.
    ''' </summary>
    Public Function GetUserWiseDoctors(ByVal UserCode As String, Optional ByVal Filter As String = "", Optional MultiHospitalCode As String = "") As DataTable
        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand()

        Dim _DtResult As New DataTable
        Dim sSql As String = ""

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser()

            _OleDbCommand.Connection = _OleDbConnection


            sSql = "SELECT DO_CODE DoCode,DOC_NAME DocName FROM DOCTOR where DOC_STATUS='Y'"

            ' The filter is upper-cased and its commas become spaces. Example: "smith,j" becomes
            ' "SMITH J" and is matched anywhere inside DOC_NAME or DO_CODE. DOC_NAME itself is not
            ' upper-cased, so name matches depend on how names are stored.
            If Filter <> "" Then
                ' Building the pattern with || inside SQL keeps the user text as a bound value.
                ' Two markers need the same value added twice, in this order.
                sSql = sSql & " AND  (DOCTOR.DOC_NAME LIKE '%' || ? || '%'"
                _OleDbCommand.Parameters.AddWithValue("?", Filter.ToUpper().Replace(",", " "))
                sSql = sSql & " OR DOCTOR.DO_CODE LIKE '%' || ? || '%')"
                _OleDbCommand.Parameters.AddWithValue("?", Filter.ToUpper().Replace(",", " "))
            End If
            sSql = sSql & " ORDER BY DOC_NAME"
            _OleDbCommand.CommandText = sSql

            Using dtrResult As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DtResult.Load(dtrResult)
            End Using

            _OleDbConnection.Close()
            Return _DtResult

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to get UserWiseDoctors.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists non-cancelled consulting-room slots for one date, hospital and OPD, optionally
    ''' narrowed by room description. Each row carries a label plus the room code, OPD code and
    ''' doctor code.
    ''' </summary>
    Public Function GetDoctorsConsultingRoom(ByVal do_date As String, ByVal doc_mhcode As String, ByVal opdccode As String, ByVal searchval As String) As DataTable

        Dim _AppSettings As New AppSettings()
        Dim _OleDbCommand As OleDbCommand
        Dim _OleDbConnection As New OleDbConnection()
        _OleDbCommand = New OleDbCommand()
        Dim mylist As New List(Of UserGroupDto)
        Dim _DtResult As New DataTable
        Dim sCommand As String = ""

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnection.Open()


            _OleDbCommand.Connection = _OleDbConnection
            ' Builds a label of the form "OPD(09:00AM-01:00PM)-Room" from the schedule's start and
            ' end times.
            sCommand = "SELECT OPDMASTER.OPDC_DESC ||'(' || TO_CHAR(DOCAPPSCHEDULEMAST.DOD_CON_FROM,'HH:MIAM') || '-' || " &
                " TO_CHAR(DOCAPPSCHEDULEMAST.DOD_CON_TO,'HH:MIAM') ||')-'                    ||CONSULTINGROOMMASTER.CRC_DESC CRC_DESC,"
            sCommand += "docappscheduledetl.crc_code,docappschedulemast.opdc_code,DOCAPPSCHEDULEDETL.DO_CODE  "
            sCommand += "From docappschedulemast,docappscheduledetl,CONSULTINGROOMMASTER,OPDMASTER "
            sCommand += "Where docappschedulemast.doc_slno = DOCAPPSCHEDULEDETL.DOC_SLNO and  "
            sCommand += "DOCAPPSCHEDULEMAST.OPDC_CODE = OPDMASTER.OPDC_CODE AND  "
            sCommand += "DOCAPPSCHEDULEDETL.CRC_CODE = CONSULTINGROOMMASTER.CRC_CODE and  "
            sCommand += "DOCAPPSCHEDULEDETL.DOC_CANCEL = 'N' AND "

            ' do_date must be day/month/year text matching 'dd/MM/yyyy', or to_date fails and the
            ' method throws.
            sCommand += "docappscheduledetl.dod_date = to_date(?,'dd/MM/yyyy') and  "
            sCommand += "DOCAPPSCHEDULEMAST.MH_CODE = ? and docappschedulemast.opdc_code = ? "
            ' With an empty searchval the pattern becomes '%%', which matches every non-null
            ' CRC_DESC.
            sCommand += " AND (CRC_DESC LIKE '%' || ? || '%')"

            _OleDbCommand.CommandText = sCommand
            ' The four values are added in the same order as the markers: date, hospital, OPD and
            ' search text. Reordering them would shift each value into the wrong condition.
            _OleDbCommand.Parameters.AddWithValue("?", If(do_date, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(doc_mhcode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(opdccode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(searchval, ""))

            Using dtrResult As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DtResult.Load(dtrResult)
            End Using


            _OleDbConnection.Close()
            Return _DtResult

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed to get Doctor list.", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

End Class
