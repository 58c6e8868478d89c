' Reads and writes in-patient data for a web application through OleDb against an Oracle database.
' It covers patient-number checks, serial numbers for nursing notes, vitals and doctor transfers,
' the doctor-transfer record itself, and lookup lists of lab outlets, doctors, procedure
' categories, procedures and pickup times. Each public method stands alone: it opens its own
' connection from the AppSettings connection string, runs one command, and disposes the command
' and connection in Finally, so calls share no state. Placeholders are positional "?" markers, so
' each method adds its parameters in the order the markers appear in the final SQL text. On
' failure a method logs through SaveTextToFile and returns a sentinel (Nothing, an empty string or
' False) instead of rethrowing.
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Web
Imports System.Data.OracleClient
Imports System.Security
Imports System.Security.Cryptography
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class InPatientDAL


#Region "Vitals"

    ''' <summary>
    ''' Calls the stored function VALD_PTNO with the patient number and returns its text result. The
    ''' ReturnValue parameter is added before the input so that it binds to the function result. A
    ''' null result fails the String conversion, lands in the Catch, is logged and comes back as
    ''' Nothing, just like a database error.
    ''' </summary>
    Public Function GetValidPatientName(ByVal Pt_No As String) As String
        Dim dataConfig As New AppSettings
        Dim oraCon As OleDb.OleDbConnection
        Dim oraCmd As New System.Data.OleDb.OleDbCommand
        oraCon = New System.Data.OleDb.OleDbConnection
        Dim sqlStr As String = ""

        Try
            oraCon.ConnectionString = dataConfig.GetConnectionString()
            oraCon.Open()
            oraCmd.Connection = oraCon
            oraCmd.CommandText = "VALD_PTNO"
            oraCmd.CommandType = CommandType.StoredProcedure
            Dim p As OleDb.OleDbParameter
            p = New OleDb.OleDbParameter("return", OleDb.OleDbType.VarChar)
            ' Variable-length output needs a buffer size, so 1024 characters is the most returned
            ' text the parameter can carry.
            p.Size = 1024
            p.Direction = ParameterDirection.ReturnValue
            oraCmd.Parameters.Add(p)
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("v_PtNo", OleDb.OleDbType.VarChar)).Value = Pt_No
            oraCmd.ExecuteNonQuery()
            Return CType(p.Value, String)
        Catch ex As Exception
            ' The log text reads the current request's raw URL, so this handler expects to run
            ' during a web request; every method below repeats the same pattern.
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oraCmd.Dispose()
            oraCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the stored function gen_nur_notes_slno for the nursing-notes serial number of the given
    ''' year, sent as a numeric parameter. The number is produced inside the database; this method
    ''' only relays it as text, or returns Nothing after a logged error.
    ''' </summary>
    Public Function GetSerialNumberForNursingNotes(ByVal _CYear As Integer) As String
        Dim dataConfig As New AppSettings
        Dim oraCon As OleDb.OleDbConnection
        Dim oraCmd As New System.Data.OleDb.OleDbCommand
        oraCon = New System.Data.OleDb.OleDbConnection
        Dim sqlStr As String = ""

        Try
            oraCon.ConnectionString = dataConfig.GetConnectionString()
            oraCon.Open()
            oraCmd.Connection = oraCon
            oraCmd.CommandText = "gen_nur_notes_slno"
            oraCmd.CommandType = CommandType.StoredProcedure
            Dim p As OleDb.OleDbParameter
            p = New OleDb.OleDbParameter("return", OleDb.OleDbType.VarChar)
            p.Size = 1024
            p.Direction = ParameterDirection.ReturnValue
            oraCmd.Parameters.Add(p)
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("v_year", OleDb.OleDbType.Numeric)).Value = _CYear
            oraCmd.ExecuteNonQuery()
            Return CType(p.Value, String)
        Catch ex As Exception
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oraCmd.Dispose()
            oraCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Checks a patient number within one hospital code through CHK_IPNO_DUPL. The return type is
    ''' Object because two kinds of value come back: the message string "Patient Already Discharged"
    ''' when the check yields Y, otherwise the Boolean True. Nothing means an error was logged, so
    ''' callers must test the type of the result.
    ''' </summary>
    Public Function VaildateIpNumberDuplication(ByVal _Pt_No As String, ByVal MhCode As String) As Object
        Dim dataConfig As New AppSettings
        Dim oraCon As OleDb.OleDbConnection
        Dim oraCmd As New System.Data.OleDb.OleDbCommand
        oraCon = New System.Data.OleDb.OleDbConnection
        Dim sqlStr As String = ""
        Dim val As Object
        Try
            oraCon.ConnectionString = dataConfig.GetConnectionString()
            oraCon.Open()
            oraCmd.Connection = oraCon
            ' NVL turns a null function result into Y, so a patient the function returns nothing
            ' for is reported the same way as an explicit Y.
            sqlStr = "SELECT NVL(CHK_IPNO_DUPL(?,?),'Y') FROM DUAL"
            oraCmd.CommandText = sqlStr
            ' Null arguments are sent as empty strings so that each parameter always has a value
            ' to bind.
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("v_PtNo", OleDb.OleDbType.VarChar)).Value = If(_Pt_No, String.Empty)
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("v_MhCode", OleDb.OleDbType.VarChar)).Value = If(MhCode, String.Empty)
            val = oraCmd.ExecuteScalar
            If val = "Y" Then
                Return "Patient Already Discharged"
            Else
                Return True
            End If
        Catch ex As Exception
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oraCmd.Dispose()
            oraCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls FIND_VITAL_SLNO_CHECK with an in-patient number and a date and returns its text result
    ''' unchanged. As with the other function calls here, a null result or a database error gives
    ''' Nothing.
    ''' </summary>
    Public Function FindVitalSlNoCheck(ByVal IpNo As String, ByVal DDate As Date) As String
        Dim dataConfig As New AppSettings
        Dim oraCon As OleDb.OleDbConnection
        Dim oraCmd As New System.Data.OleDb.OleDbCommand
        oraCon = New System.Data.OleDb.OleDbConnection
        Dim sqlStr As String = ""

        Try
            oraCon.ConnectionString = dataConfig.GetConnectionString()
            oraCon.Open()
            oraCmd.Connection = oraCon
            oraCmd.CommandText = "FIND_VITAL_SLNO_CHECK"
            oraCmd.CommandType = CommandType.StoredProcedure
            Dim p As OleDb.OleDbParameter
            p = New OleDb.OleDbParameter("return", OleDb.OleDbType.VarChar)
            p.Size = 1024
            p.Direction = ParameterDirection.ReturnValue
            oraCmd.Parameters.Add(p)
            ' The in-patient number is bound as fixed-length Char, and the date is sent as an
            ' OleDb Date, so the function receives a real date value and not formatted text.
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("ip", OleDb.OleDbType.Char)).Value = IpNo
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("ld", OleDb.OleDbType.Date)).Value = DDate
            oraCmd.ExecuteNonQuery()
            Return CType(p.Value, String)
        Catch ex As Exception
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oraCmd.Dispose()
            oraCon.Dispose()
        End Try
    End Function

#End Region

#Region "Doctor Transfer"

    ''' <summary>
    ''' Generates the doctor-transfer serial number through GEN_TR_SLNO for the current year and a
    ''' hospital code. On error it returns an empty string rather than Nothing, so callers must
    ''' check for "" here.
    ''' </summary>
    Public Function TransSlNo(ByVal Hcode As String) As String
        Dim oraCon As OleDb.OleDbConnection
        Dim oraCmd As New System.Data.OleDb.OleDbCommand
        oraCon = New System.Data.OleDb.OleDbConnection
        Dim dataConfig As New AppSettings
        Dim sqlStr As String = ""
        Try
            oraCon.ConnectionString = dataConfig.GetConnectionString()
            oraCon.Open()
            oraCmd.Connection = oraCon
            sqlStr = " select GEN_TR_SLNO(?,?) from dual "
            oraCmd.CommandText = sqlStr
            ' The year comes from the web server's clock, not the database's, and is sent as its
            ' digits in text form.
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("v_year", OleDb.OleDbType.VarChar)).Value = CType(System.DateTime.Now.Year, String)
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("v_hcode", OleDb.OleDbType.VarChar)).Value = If(Hcode, String.Empty)
            Return CType(oraCmd.ExecuteScalar, String)
        Catch ex As Exception
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            oraCmd.Dispose()
            oraCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one TRANSFERDOC row recording that an in-patient moves from the current doctor to a
    ''' new one, using the serial number carried in the DTO. Returns True after the commit and False
    ''' after a logged failure.
    ''' </summary>
    Public Function TransPatientDoctor(ByVal _transDocDto As Core.TransferDoctorDto) As Boolean
        Dim oraCon As OleDb.OleDbConnection
        Dim oraCmd As New System.Data.OleDb.OleDbCommand
        oraCon = New System.Data.OleDb.OleDbConnection
        Dim dataConfig As New AppSettings
        Dim sqlStr As String = ""
        Dim oratransaction As OleDb.OleDbTransaction = Nothing
        Try
            oraCon.ConnectionString = dataConfig.GetConnectionString()
            oraCon.Open()
            oraCmd.Connection = oraCon
            ' The insert runs inside an explicit transaction. The command must be attached to it
            ' before executing, because OleDb refuses a command that is not enlisted in the
            ' connection's pending transaction.
            oratransaction = oraCon.BeginTransaction()
            oraCmd.Transaction = oratransaction
            sqlStr = " INSERT INTO TRANSFERDOC  "
            sqlStr = sqlStr & "(TR_NWDOCODE, TR_SLNO, IP_NO, TR_CRDOCODE, TRD_DATE, US_CODE,MH_CODE ) VALUES("
            ' Each "?" appended here is followed at once by its parameter, which keeps the
            ' positional order in step with the column list.
            sqlStr = sqlStr & "?,"
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("TR_NWDOCODE", OleDb.OleDbType.VarChar)).Value = If(_transDocDto.NewDocCode, String.Empty)
            sqlStr = sqlStr & "?,"
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("TR_SLNO", OleDb.OleDbType.VarChar)).Value = If(_transDocDto.TransSlNo, String.Empty)
            sqlStr = sqlStr & "?,"
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("IP_NO", OleDb.OleDbType.VarChar)).Value = If(_transDocDto.InPatientNo, String.Empty)
            sqlStr = sqlStr & "?,"
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("TR_CRDOCODE", OleDb.OleDbType.VarChar)).Value = If(_transDocDto.OldDocCode, String.Empty)
            ' The transfer date is the database's sysdate, so no parameter is added for it and the
            ' next parameter binds to US_CODE.
            sqlStr = sqlStr & "sysdate,"
            sqlStr = sqlStr & "?,?)"
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("US_CODE", OleDb.OleDbType.VarChar)).Value = If(_transDocDto.UserCode, String.Empty)
            oraCmd.Parameters.Add(New OleDb.OleDbParameter("MH_CODE", OleDb.OleDbType.VarChar)).Value = If(_transDocDto.MultiHospitalCode, String.Empty)
            oraCmd.CommandText = sqlStr
            oraCmd.ExecuteNonQuery()
            oratransaction.Commit()
            Return True
        Catch ex As Exception
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' If the failure happened before BeginTransaction, for example in Open, there is
            ' nothing to roll back. Otherwise the rollback discards the uncommitted insert.
            If oratransaction IsNot Nothing Then
                If oratransaction IsNot Nothing Then oratransaction.Rollback()
            End If
            Return False
        Finally
            oraCmd.Dispose()
            oraCon.Dispose()
        End Try
    End Function

#End Region

#Region "Check lists"

#Region "Lab Out lets"

    ''' <summary>
    ''' Lists bill counters as lab outlets, with code and description, sorted by description. An
    ''' empty or omitted hospital code skips the WHERE clause entirely and returns the counters of
    ''' every hospital.
    ''' </summary>
    Public Function GetAllLabOutlets(Optional ByVal HoCode As String = "") As DataTable
        Dim _DataTable As New DataTable
        Dim dataConfig As New AppSettings
        Dim sqlConn As OleDb.OleDbConnection
        Dim sqlComm As New OleDb.OleDbCommand
        sqlConn = New OleDb.OleDbConnection

        Dim sqlstr As String = ""

        Try
            sqlConn.ConnectionString = dataConfig.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            sqlstr = "SELECT BILLCOUNTER.OU_CODE,"
            sqlstr += "  BILLCOUNTER.BCC_DESC  "
            sqlstr += "  FROM BILLCOUNTER  "
            ' The filter and its parameter are added together, so the number of markers always
            ' matches the number of parameters.
            If Not String.IsNullOrEmpty(HoCode) Then
                sqlstr += "  WHERE BILLCOUNTER.MH_CODE=?  "
                sqlComm.Parameters.Add(New OleDb.OleDbParameter("MH_CODE", OleDb.OleDbType.VarChar)).Value = HoCode
            End If
            sqlstr += "  ORDER BY  BILLCOUNTER.BCC_DESC ASC "

            sqlComm.CommandText = sqlstr
            Using reader As Data.OleDb.OleDbDataReader = sqlComm.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            Return _DataTable
        Catch ex As Exception
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

#End Region

#Region "Doctor list"

    ''' <summary>
    ''' Lists active doctors (DOC_STATUS Y) with code and name, sorted by name. It takes no input
    ''' and returns Nothing after a logged error.
    ''' </summary>
    Public Function GetAllDoctors() As DataTable
        Dim _DataTable As New DataTable
        Dim dataConfig As New AppSettings
        Dim sqlConn As OleDb.OleDbConnection
        Dim sqlComm As New OleDb.OleDbCommand
        sqlConn = New OleDb.OleDbConnection

        Dim sqlstr As String = ""

        Try
            sqlConn.ConnectionString = dataConfig.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            sqlstr = "SELECT DOCTOR.DO_CODE,"
            sqlstr += "  DOCTOR.DOC_NAME  "
            sqlstr += "  FROM DOCTOR "
            sqlstr += " WHERE DOC_STATUS='Y' "
            sqlstr += "  ORDER BY  DOCTOR.DOC_NAME ASC "

            sqlComm.CommandText = sqlstr
            Using reader As Data.OleDb.OleDbDataReader = sqlComm.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            Return _DataTable
        Catch ex As Exception
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

#End Region

#End Region

#Region "Get ProcedureList"

    ''' <summary>
    ''' Lists the active procedure categories of one lab outlet whose description or code contains
    ''' the search text, sorted by description.
    ''' </summary>
    Public Function GetCategoryListByLabCode(ByVal LabCode As String, Optional ByVal Searchval As String = "") As DataTable
        Dim _DataTable As New DataTable
        Dim dataConfig As New AppSettings
        Dim sqlConn As OleDb.OleDbConnection
        Dim sqlComm As New OleDb.OleDbCommand
        sqlConn = New OleDb.OleDbConnection

        Dim sqlstr As String = ""

        Try

            sqlConn.ConnectionString = dataConfig.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            sqlstr = "SELECT PROCATEGORY.PC_CODE,"
            sqlstr += "  PROCATEGORY.PCC_DESC  "
            sqlstr += "  FROM PROCATEGORY "
            ' The search text is wrapped in % on both sides in SQL. Oracle ignores a null operand
            ' of ||, so a null search value gives %% and matches every non-null value. The
            ' comparison is case-sensitive.
            sqlstr += " WHERE PROCATEGORY.OU_CODE=? AND PROCATEGORY.PCC_STATUS = 'Y' " & _
                " AND (PROCATEGORY.PCC_DESC LIKE '%' || ? || '%' OR PROCATEGORY.PC_CODE LIKE '%' || ? || '%' )"
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("OU_CODE", OleDb.OleDbType.VarChar)).Value = If(LabCode, String.Empty)
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("PCC_DESC", OleDb.OleDbType.VarChar)).Value = If(Searchval, String.Empty)
            ' The same search text is bound twice because each positional marker needs its own
            ' parameter.
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("PC_CODE", OleDb.OleDbType.VarChar)).Value = If(Searchval, String.Empty)
            ' Appending ORDER BY after the parameters is safe for binding because it adds no
            ' marker.
            sqlstr += "  ORDER BY  PROCATEGORY.PCC_DESC ASC "

            sqlComm.CommandText = sqlstr
            Using reader As Data.OleDb.OleDbDataReader = sqlComm.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            Return _DataTable
        Catch ex As Exception
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches billable procedures (PDC_STATUS and PDC_REQINBILLSCRN both Y) by description or
    ''' alias, and returns at most 50 rows with rate, container, report type, CPT code and scheme
    ''' coverage. The search can optionally be narrowed to one outlet, one procedure code, one
    ''' hospital and a doctor's favourites. The SQL and the parameter list grow together, so each
    ''' optional filter adds its text and its parameter in the same step.
    ''' </summary>
    Public Function GetProcedureList(ByVal CatCode As String, ByVal OuCode As String, Optional ByVal Searchval As String = "", Optional mhCode As String = "", Optional pdcode As String = "", Optional ByVal DoCode As String = "", Optional ByVal favChkd As Boolean = False, Optional ByVal ConsultType As String = "O", Optional ByVal scCode As String = "", Optional ByVal rcCode As String = "") As DataTable
        Dim _DataTable As New DataTable
        Dim dataConfig As New AppSettings
        Dim sqlConn As OleDb.OleDbConnection
        Dim sqlComm As New OleDb.OleDbCommand
        sqlConn = New OleDb.OleDbConnection

        Dim sqlstr As String = ""

        Try
            sqlConn.ConnectionString = dataConfig.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            ' The outermost query caps the rows after the ORDER BY, so the first 50 in that
            ' order are returned.
            sqlstr = "  Select * from ( SELECT PRODESCRIPTION.PD_CODE, "
            sqlstr += "                  PRODESCRIPTION.PDC_DESC, "
            sqlstr += "                  PRODESCRIPTION.PDC_ALIAS, "
            ' Decode yields the container code alone when there is no container colour; otherwise
            ' it joins code and colour with a comma, so code C1 with colour RED becomes C1,RED.
            sqlstr += "                  Decode(Nvl(Pickupcontainers.Ppc_Color,'N'),'N',Prodescription.Ppc_Code,"
            sqlstr += "                  Prodescription.Ppc_Code || ',' || Pickupcontainers.Ppc_Color) Ppc_Code, "
            sqlstr += "                  PRODESCRIPTION.PDC_PICKUPBY, "
            sqlstr += "                  Pickupcontainers.Ppc_Color, "
            sqlstr += "                  PROCATEGORY.PCC_TYPE ,"
            sqlstr += "                  NVL(VW_PRODESCRIPTION.PDN_RATE, 0.0) As Amount,"
            sqlstr += "                  PRODESCRIPTION.PDC_REPTYPE REPORTTYPE, "
            ' coveredProc is the procedure code from the outer-joined scheme table. It has a value
            ' only when a matching active scheme row exists, and is null for procedures the scheme
            ' does not cover.
            sqlstr += "                  NVL(PRODESCRIPTION.CPT_CODE,'') CPT_CODE,schemeip.pd_code coveredProc "
            sqlstr += "    FROM prodescription, vw_prodescription,progroup,PROCATEGORY,Pickupcontainers,schemeip    "
            ' DRPROCEDURE joins the FROM list only for favourites. The matching join conditions
            ' further down test the same flag, so both places must change together.
            If favChkd = True Then
                sqlstr += ",DRPROCEDURE    "
            End If
            sqlstr += "         WHERE (PRODESCRIPTION.PDC_STATUS = 'Y') "
            sqlstr += "         AND PROGROUP.PG_CODE=PRODESCRIPTION.PG_CODE "
            ' The (+) marks make Pickupcontainers, schemeip and PROCATEGORY the optional side of
            ' Oracle outer joins, so procedures without a container, scheme row or category are
            ' still returned.
            sqlstr += "         And Pickupcontainers.Ppc_Code(+) = Prodescription.Ppc_Code "
            sqlstr += "         AND PRODESCRIPTION.PD_CODE =  vw_prodescription.PD_CODE "
            sqlstr += "         And schemeip.Pd_Code(+) = Prodescription.Pd_Code "
            ' NVL lets a scheme row with no hospital code apply to any hospital, while a row that
            ' has a code must equal mhCode. mhCode is therefore bound twice, once for each marker.
            sqlstr += "         And schemeip.sc_Code(+) = ?   AND NVL(schemeip.scc_MHCODE(+),?)=?"
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("sc_Code", OleDb.OleDbType.VarChar)).Value = If(scCode, String.Empty)
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("scc_MHCODE", OleDb.OleDbType.VarChar)).Value = If(mhCode, String.Empty)
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("mh_Code", OleDb.OleDbType.VarChar)).Value = If(mhCode, String.Empty)
            ' Scheme rows count only when their trimmed rate-class code equals rcCode and their
            ' status is Y. These conditions carry (+), so they restrict which scheme row joins
            ' instead of removing the procedure.
            sqlstr += "         And Trim(schemeip.rc_Code(+)) = ? AND nvl(schemeip.sc_status(+),'N')='Y' "
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("rc_Code", OleDb.OleDbType.VarChar)).Value = rcCode.Trim()


            If favChkd = True Then
                sqlstr += "         AND PRODESCRIPTION.PD_CODE =  DRPROCEDURE.PD_CODE "
                sqlstr += "         AND DRPROCEDURE.DO_CODE =? "
                sqlComm.Parameters.Add(New OleDb.OleDbParameter("DO_CODE", OleDb.OleDbType.VarChar)).Value = If(DoCode, String.Empty)
                sqlstr += "         AND DRPROCEDURE.DPC_CONSULTTYPE=?"
                sqlComm.Parameters.Add(New OleDb.OleDbParameter("DPC_CONSULTTYPE", OleDb.OleDbType.VarChar)).Value = If(ConsultType, String.Empty)
            End If
            ' In Visual Basic a Nothing string compares equal to "", so both Nothing and an empty
            ' value leave out the outlet filter; the same holds for pdcode below.
            If OuCode <> "" Then
                sqlstr += "         AND vw_prodescription.OU_CODE =? "
                sqlComm.Parameters.Add(New OleDb.OleDbParameter("OU_CODE", OleDb.OleDbType.VarChar)).Value = OuCode
            End If
            If pdcode <> "" Then
                sqlstr += "         AND vw_prodescription.pd_code =? "
                sqlComm.Parameters.Add(New OleDb.OleDbParameter("pd_code", OleDb.OleDbType.VarChar)).Value = pdcode
            End If
            sqlstr += "  AND  PROCATEGORY.PC_CODE(+)= PRODESCRIPTION.PC_CODE "
            ' This hospital filter on the rate view is separate from the scheme match above. It is
            ' added only for a non-empty mhCode, and its parameter comes after pd_code in marker
            ' order.
            If Not String.IsNullOrEmpty(mhCode) Then
                sqlstr += "         AND  vw_prodescription.MH_CODE =? "
                sqlComm.Parameters.Add(New OleDb.OleDbParameter("MH_CODE", OleDb.OleDbType.VarChar)).Value = mhCode
            End If
            sqlstr += "         AND prodescription.PDC_REQINBILLSCRN='Y' "
            ' Description and alias are each matched by containment, case-sensitively. The outer
            ' parentheses keep the OR from escaping the preceding AND conditions.
            sqlstr += "         AND( (PRODESCRIPTION.PDC_DESC LIKE '%' || ? || '%') "
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("PDC_DESC", OleDb.OleDbType.VarChar)).Value = If(Searchval, String.Empty)
            sqlstr += "         OR (PRODESCRIPTION.PDC_ALIAS LIKE '%' || ? || '%')) "
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("PDC_ALIAS", OleDb.OleDbType.VarChar)).Value = If(Searchval, String.Empty)
            ' Closes the inner select opened at the start, so the ORDER BY that follows sorts the
            ' finished joined result.
            sqlstr += "         ) "
            ' Rows sort by where the search text first appears in the description, then
            ' alphabetically. For the search CBC, CBC COUNT (position 1) comes before FULL CBC
            ' (position 6). Rows matched only through the alias get position 0 and sort ahead of
            ' both.
            sqlstr += "     ORDER BY instr(PDC_DESC,?),PDC_DESC ASC "
            sqlstr = "SELECT * FROM (" & sqlstr & ") WHERE ROWNUM <= 50"
            ' This parameter binds the ORDER BY marker, which is the last "?" in the text. Adding
            ' it after the ROWNUM wrap is fine because the wrap adds no marker.
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("ORDER_DESC", OleDb.OleDbType.VarChar)).Value = If(Searchval, String.Empty)
            sqlComm.CommandText = sqlstr
            Using reader As Data.OleDb.OleDbDataReader = sqlComm.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            Return _DataTable
        Catch ex As Exception
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active pickup times whose description or code contains the search text, returning
    ''' code, description and time sorted by description.
    ''' </summary>
    Public Function GetProcedureTime(Optional ByVal Searchval As String = "") As DataTable
        Dim _DataTable As New DataTable
        Dim dataConfig As New AppSettings
        Dim sqlConn As OleDb.OleDbConnection
        Dim sqlComm As New OleDb.OleDbCommand
        sqlConn = New OleDb.OleDbConnection

        Dim sqlstr As String = ""

        Try

            sqlConn.ConnectionString = dataConfig.GetConnectionString()
            sqlConn.Open()
            sqlComm.Connection = sqlConn

            sqlstr = "SELECT  PICKUPTIME. PP_CODE,"
            sqlstr += "  PICKUPTIME.PPC_DESC,"
            sqlstr += "  PICKUPTIME.PPC_TIME"
            sqlstr += "  FROM  PICKUPTIME "
            ' The description is matched in any case, while the code match stays case-sensitive.
            sqlstr += " WHERE ((UPPER(PICKUPTIME.PPC_DESC) LIKE '%' || ? || '%') OR (PICKUPTIME. PP_CODE LIKE '%' || ? || '%')) " & _
                      "AND (PICKUPTIME.PPC_STATUS='Y') "
            ' The upper-casing here pairs with UPPER on the column in SQL; changing one side
            ' without the other would stop mixed-case descriptions from matching.
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("PPC_DESC", OleDb.OleDbType.VarChar)).Value = If(Searchval, String.Empty).ToUpper
            sqlComm.Parameters.Add(New OleDb.OleDbParameter("PP_CODE", OleDb.OleDbType.VarChar)).Value = If(Searchval, String.Empty)
            sqlstr += "  ORDER BY  PICKUPTIME.PPC_DESC ASC "

            sqlComm.CommandText = sqlstr
            Using reader As Data.OleDb.OleDbDataReader = sqlComm.ExecuteReader()
                _DataTable.Load(reader)
            End Using
            Return _DataTable
        Catch ex As Exception
            dataConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

#End Region

End Class
