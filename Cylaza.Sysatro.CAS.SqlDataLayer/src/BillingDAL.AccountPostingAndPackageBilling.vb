' Reads billing data from an Oracle database through OleDb for account posting,
' duplicate-procedure checks, copay lookups, package billing and payment-type decisions. Every
' method follows the same pattern: it takes a connection string from AppSettings, opens its own
' connection, binds values to positional ? placeholders in the order they appear in the SQL, and
' then either loads the rows into a DataTable or reads one value with ExecuteScalar. No state is
' shared between calls, and each method disposes its own command and connection in a Finally
' block. On any exception a method logs the method name, message and request URL through
' AppSettings.SaveTextToFile and returns Nothing, so callers must tell Nothing (failure) apart
' from an empty table or empty string (no match).
Imports System.Data.OleDb

Partial Public Class BillingDAL

#Region "Post Patient Bill"

    ''' <summary>
    ''' Returns the post flag and post date, as day/month/year text, for every post row with the
    ''' given MH_CODE.
    ''' </summary>
    Public Function GetAccountPostDetails(ByVal mhcode As String) As DataTable
        Dim da As New AppSettings()
        Dim dtLoad As New DataTable()
        Dim cmd As New OleDb.OleDbCommand()
        Dim cn As New OleDb.OleDbConnection()
        Dim objDbFunctions As New ClassDbFunctions
        Dim strSql As String = ""
        Try
            cn.ConnectionString = da.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "SELECT NVL(POC_FLAG,'')POC_FLAG, "
            strSql = strSql & "  TO_CHAR(POD_DATE,'dd/MM/yyyy')POD_DATE FROM post WHERE MH_CODE= ? "
            cmd.CommandText = strSql
            ' OleDb ignores parameter names and binds by position, so each AddWithValue must
            ' follow the order of the ? marks. Appending "" turns a Nothing argument into an empty
            ' string.
            cmd.Parameters.AddWithValue("?", mhcode & "")

            Using rd As OleDbDataReader = cmd.ExecuteReader()
                ' DataTable.Load builds its columns from the reader, so a code with no post rows
                ' still returns a table with POC_FLAG and POD_DATE columns and zero rows.
                dtLoad.Load(rd)
            End Using
            cn.Close()

            Return dtLoad
        Catch ex As Exception
            da.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing rather than an empty table lets callers tell a failed query from
            ' one that found no rows.
            Return Nothing
        Finally
            cmd.Dispose()
            ' Disposing the connection closes it, so it is released even when the query throws
            ' before Close is reached.
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fetches the bill date, as dd/MM/yyyy text, of the outpatient bill identified by MH_CODE and
    ''' OPC_SLNO.
    ''' </summary>
    Public Function GetConBillDetlsForAccountPost(ByVal oucode As String, ByVal mhcode As String, ByVal opcslno As String) As DataTable

        Dim da As New AppSettings()
        Dim dtLoad As New DataTable()
        Dim cmd As New OleDb.OleDbCommand()
        Dim cn As New OleDb.OleDbConnection()
        Dim objDbFunctions As New ClassDbFunctions
        Dim strSql As String = ""
        Try
            cn.ConnectionString = da.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "SELECT TO_CHAR(OPD_DATE,'dd/MM/yyyy')OPD_DATE "
            strSql = strSql & "FROM OPBILLMAST "
            strSql = strSql & "where OPBILLMAST.MH_CODE =? "
            strSql = strSql & "AND OPBILLMAST.OPC_SLNO =? "
            cmd.CommandText = strSql
            ' mhcode is added before opcslno because the WHERE clause lists MH_CODE first;
            ' swapping them would compare each value against the wrong column.
            cmd.Parameters.AddWithValue("?", mhcode & "")
            cmd.Parameters.AddWithValue("?", opcslno & "")

            Using rd As OleDbDataReader = cmd.ExecuteReader()
                dtLoad.Load(rd)
            End Using
            cn.Close()

            Return dtLoad
        Catch ex As Exception
            da.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists bill numbers and discharge dates for one patient and MH_CODE, joining BILLMAST to
    ''' DISBILLMAST on both DMC_SLNO and PT_NO.
    ''' </summary>
    Public Function GetDischargeBilldetlsForAccountPost(ByVal oucode As String, ByVal mhcode As String, ByVal ptno As String) As DataTable

        Dim da As New AppSettings()
        Dim dtLoad As New DataTable()
        Dim cmd As New OleDb.OleDbCommand()
        Dim cn As New OleDb.OleDbConnection()
        Dim objDbFunctions As New ClassDbFunctions
        Dim strSql As String = ""
        Try
            cn.ConnectionString = da.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = "SELECT BILLMAST.BM_NO, "
            strSql = strSql & "  BMC_CACR, "
            strSql = strSql & "  TO_CHAR(DISBILLMAST.DMD_DATE,'DD/MM/YYYY')DMD_DATE "
            strSql = strSql & "FROM BILLMAST, "
            strSql = strSql & "  DISBILLMAST "
            strSql = strSql & "WHERE BILLMAST.DMC_SLNO=DISBILLMAST.DMC_SLNO "
            strSql = strSql & "AND DISBILLMAST.PT_NO  =? "
            strSql = strSql & "AND DISBILLMAST.MH_CODE=? "
            ' Only BILLMAST rows with BMC_CACR 'I' are kept, so the BMC_CACR column of the result
            ' always reads 'I'.
            strSql = strSql & "AND BILLMAST.PT_NO=DISBILLMAST.PT_NO AND BILLMAST.BMC_CACR  ='I'  "
            cmd.CommandText = strSql
            ' ptno is bound first to match the PT_NO placeholder, which comes before MH_CODE in
            ' the WHERE clause.
            cmd.Parameters.AddWithValue("?", ptno & "")
            cmd.Parameters.AddWithValue("?", mhcode & "")

            Using rd As OleDbDataReader = cmd.ExecuteReader()
                dtLoad.Load(rd)
            End Using
            cn.Close()

            Return dtLoad
        Catch ex As Exception
            da.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Looks up the category-wise copay settings for an insurance serial and a procedure.
    ''' </summary>
    Public Function GetCoperBasedOnCategory(ByVal insSlno As String, ByVal pdCode As String) As DataTable
        Dim da As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim dataTb As New DataTable
        Try
            cn.ConnectionString = da.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' A missing exclude-limit flag defaults to 'N', and missing OP and IP copay
            ' percentages default to 0.
            strSql = "Select Nvl(INC_EXCLUDELIMIT,'N') INC_EXCLUDELIMIT, "
            strSql &= "Nvl(Ins_Opcopayper,0) Ins_Opcopayper, "
            strSql &= "Nvl(INS_IPCOPAYPER,0) INS_IPCOPAYPER, "
            strSql &= "Nvl(INS_SLNO,'') INS_SLNO "
            strSql &= "From Ins_Categwisecopay "
            ' The nested subqueries walk from the procedure code to its group code and then to
            ' that group's category code. For example, pdCode X in group G of category C returns
            ' the Ins_Categwisecopay rows with Ins_Slno = insSlno and Pc_Code = C.
            strSql &= "Where Ins_Slno = ? And Pc_Code In (Select Pc_Code From Progroup Where Pg_Code In (Select Pg_Code From Prodescription Where Pd_Code = ?))"
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", insSlno & "")
            cmd.Parameters.AddWithValue("?", pdCode & "")

            ' No Close call is made here; the Dispose in Finally closes the connection.
            Using rd As OleDbDataReader = cmd.ExecuteReader
                dataTb.Load(rd)
            End Using
            Return dataTb
        Catch ex As Exception
            da.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    'Duplicate Billing Procedure
    Public Function GetDuplicateProcedureDetails(ByVal billDate As Date, ByVal ptno As String, ByVal pdCode As String, ByVal mhcode As String, Optional ByVal bmcSlno As String = "") As DataTable

        ' Finds uncancelled bill lines for the same patient, procedure and MH_CODE, together with
        ' each procedure's repeat duration, its duration and the bill time.
        Dim da As New AppSettings()
        Dim dtLoad As New DataTable()
        Dim cmd As New OleDb.OleDbCommand()
        Dim cn As New OleDb.OleDbConnection()
        Dim strSql As String = ""
        Try
            cn.ConnectionString = da.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' Null repeat durations come back as '0'. bmd_date uses a 12-hour clock with an AM/PM
            ' marker, so anything parsing it must use that pattern.
            strSql = "SELECT nvl(PRODESCRIPTION.pdn_repeatduration,'0')pdn_repeatduration, nvl(pdn_duration,'')pdn_duration, "
            strSql = strSql & "  billdetl.pd_code, "
            strSql = strSql & "  PRODESCRIPTION.pdc_desc, "
            strSql = strSql & "  billmast.pt_no, "
            strSql = strSql & "  to_char(billmast.bmd_date,'dd/mm/yyyy hh:mi:ss AM') AS bmd_date "
            strSql = strSql & "FROM PRODESCRIPTION, "
            strSql = strSql & "  billmast, "
            strSql = strSql & "  billdetl "
            strSql = strSql & "WHERE PRODESCRIPTION.pd_code=billdetl.pd_code "
            strSql = strSql & "AND billdetl.bmc_slno=billmast.bmc_slno "
            strSql = strSql & "AND billmast.pt_no          =? "
            strSql = strSql & "AND billdetl.pd_code        =? "
            strSql = strSql & "AND billmast.mh_code=?  "
            ' Bills whose Bmc_Cancel flag is null are treated as not cancelled.
            strSql &= "AND Nvl(Billmast.Bmc_Cancel,'N') = 'N' "
            cmd.Parameters.AddWithValue("?", ptno & "")
            cmd.Parameters.AddWithValue("?", pdCode & "")
            cmd.Parameters.AddWithValue("?", mhcode & "")
            ' When bmcSlno is given, lines of that bill are left out. The clause is appended after
            ' the three fixed ones, so its parameter is added fourth and the positional order
            ' still lines up: for ptno P1, pdCode X, mhcode M and bmcSlno B5, the values bind as
            ' P1, X, M, B5.
            If bmcSlno <> "" Then
                strSql = strSql & "AND billmast.Bmc_Slno <> ?  "
                cmd.Parameters.AddWithValue("?", bmcSlno)
            End If

            ' CommandText is assigned only after the optional clause, since the SQL text is not
            ' final until then.
            cmd.CommandText = strSql

            Using rd As OleDbDataReader = cmd.ExecuteReader()
                dtLoad.Load(rd)
            End Using
            Return dtLoad
        Catch ex As Exception
            da.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


    'AUTO DECUT CONSULTAION CHARGES WHEN DOING A PROCEDURE
    Public Function GetConsultaionDeductByProcedure(ByVal mhcode As String, ByVal oucode As String, ByVal pdcode As String) As String
        ' Returns the PDC_DEDCONS value for a procedure under the given MH_CODE from
        ' VW_PRODESCRIPTION as a single string.
        Dim da As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand()
        Dim cn As New OleDb.OleDbConnection()
        Dim objDbFunctions As New ClassDbFunctions
        Try
            Dim strSql As String = ""
            Dim dtLoad As New DataTable()
            cn.ConnectionString = da.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' This initial "0" is always replaced by the query result below.
            Dim dedConsFromPro As String = "0"

            strSql = "select nvl(VW_PRODESCRIPTION.PDC_DEDCONS,'0')PDC_DEDCONS "
            strSql = strSql & "FROM VW_PRODESCRIPTION "
            strSql = strSql & " where VW_PRODESCRIPTION.MH_CODE(+) =? and "
            strSql = strSql & "VW_PRODESCRIPTION.PD_CODE =?  "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", mhcode & "")
            cmd.Parameters.AddWithValue("?", pdcode & "")
            ' ExecuteScalar reads the first column of the first row. A null column already comes
            ' back as '0' through NVL, while no matching row gives Nothing, which & "" turns into
            ' an empty string.
            dedConsFromPro = cmd.ExecuteScalar() & ""
            Return dedConsFromPro
        Catch ex As Exception
            da.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

#Region "Package BillingNew"

    ''' <summary>
    ''' Lists doctors with their department description, optionally filtered by exact doctor code
    ''' and by a name substring. With both filters blank it returns every doctor that joins through
    ''' speciality to department.
    ''' </summary>
    Public Function GetDoctorListForPackage(Optional ByVal DoCode As String = "", Optional ByVal DocName As String = "") As DataTable
        Dim da As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim dataTb As New DataTable
        Try
            cn.ConnectionString = da.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            strSql &= " SELECT doctor.Do_Code, "
            strSql &= "   doctor.Doc_Name, "
            strSql &= "   Department.Dpc_Desc "
            strSql &= " FROM doctor, "
            strSql &= "   speciality, "
            strSql &= "   department "
            ' These are inner joins, so a doctor whose speciality or department row is missing is
            ' not listed.
            strSql &= " WHERE Doctor.Sp_Code   = Speciality.Sp_Code "
            strSql &= " AND Speciality.Dp_Code = Department.Dp_Code "
            ' Each filter adds its placeholder and its parameter together, so the parameter count
            ' always equals the number of ? marks. Code only gives one, name only gives one, and
            ' both give two in code-then-name order.
            If DoCode.Trim.Length > 0 Then
                strSql &= " AND doctor.Do_Code =? "
                cmd.Parameters.AddWithValue("?", DoCode.ToUpper.Trim)
            End If
            If DocName.Trim.Length > 0 Then
                ' The name is trimmed and upper-cased, then wrapped in % on both sides by SQL
                ' concatenation; for DocName ' ann ' the pattern becomes %ANN%.
                strSql &= " AND doctor.Doc_Name LIKE '%' || ? || '%' "
                cmd.Parameters.AddWithValue("?", DocName.ToUpper.Trim)
            End If
            cmd.CommandText = strSql

            Using rd As OleDbDataReader = cmd.ExecuteReader
                dataTb.Load(rd)
            End Using
            Return dataTb
        Catch ex As Exception
            da.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the scheduled procedure lines of one package bill for an MH_CODE, with procedure
    ''' description and doctor name, ordered by bmc_cnt.
    ''' </summary>
    Public Function GetPackageBillingDetails(Optional ByVal bmcslno As String = "", Optional ByVal mhcode As String = "", Optional ByVal ouCode As String = "") As DataTable
        Dim da As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim cn As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim dataTb As New DataTable
        Try
            cn.ConnectionString = da.GetConnectionString
            cn.Open()
            cmd.Connection = cn

            ' rownum is numbered as rows are fetched, before ORDER BY is applied, so SlNo is a
            ' counter produced by this query rather than a value stored on the line.
            strSql = "SELECT bmc_slno,rownum SlNo, "
            strSql &= "  packagebillingdetails.pk_code ,nvl(prodescription.pdc_desc,'')Procedure,  "
            strSql &= "  packagebillingdetails.Pkd_schdate SH_DATE,Doctor.doc_name Doctor,  "
            strSql &= "  packagebillingdetails.pd_code , "
            strSql &= "  packagebillingdetails.DO_CODE, "
            strSql &= "  packagebillingdetails.bmc_cnt , "
            strSql &= "  packagebillingdetails.PKC_STATUS "
            strSql &= "FROM packagebillingdetails,prodescription,Doctor "
            ' Prodescription is an inner join, so lines whose pd_code has no description row drop
            ' out. Doctor is an outer join through (+), so lines without a doctor stay, with a
            ' null doctor name.
            strSql &= "WHERE packagebillingdetails.pd_code=prodescription.pd_code and packagebillingdetails.do_code=Doctor.do_code(+)  "
            strSql = strSql & "and packagebillingdetails.bmc_slno =? "
            strSql = strSql & "and packagebillingdetails.PKC_MHCODE =? "
            strSql &= "ORDER BY bmc_cnt"

            cmd.CommandText = strSql
            ' bmcslno is trimmed and upper-cased before binding, so ' pk12 ' is bound as PK12.
            cmd.Parameters.AddWithValue("?", bmcslno.ToUpper.Trim)
            cmd.Parameters.AddWithValue("?", mhcode & "")
            Using rd As OleDbDataReader = cmd.ExecuteReader
                dataTb.Load(rd)
            End Using
            Return dataTb
        Catch ex As Exception
            da.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cn.Dispose()
            cmd.Dispose()
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Returns the patient's payment type, choosing the inpatient or outpatient column depending on
    ''' whether ipop is blank.
    ''' </summary>
    Public Function GetPaymentTypeAccordingToVisit(ByVal ipop As String, ByVal ptno As String, ByVal mhCode As String, ByVal bmdDate As Date) As String
        Dim da As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand()
        Dim cn As New OleDb.OleDbConnection()
        Dim objDbFunctions As New ClassDbFunctions
        Dim strSql As String = ""

        Try

            Dim pType As String = ""

            cn.ConnectionString = da.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' Any non-blank ipop selects the inpatient path. That path needs both the
            ' IP-applicable and status flags set to 'Y' and applies no date check.
            If Trim(ipop) <> "" Then
                strSql = "Select ptc_phip_paytype "
                strSql = strSql & "   FROM(PATIENT_PAYMENTTYPE)"
                strSql = strSql & "  WHERE NVL(PTC_IPAPPLICABLE,'N') = 'Y' "
                strSql = strSql & "  AND NVL(PTC_STATUS,'N')         = 'Y' "
                strSql = strSql & "   AND PT_NO                       =? "
                strSql = strSql & "   AND MH_CODE                     =? "
            Else
                ' A blank ipop selects the outpatient path, which keeps only active rows whose
                ' validity range covers bmdDate.
                strSql = " Select ptc_phop_paytype "
                strSql = strSql & "  FROM(PATIENT_PAYMENTTYPE)"
                strSql = strSql & "  WHERE NVL(PTC_STATUS,'N') = 'Y'"
                strSql = strSql & "  AND PT_NO                 =? "
                strSql = strSql & " AND MH_CODE              =? "
                ' bmdDate goes into the SQL text itself, converted with the Date's default string
                ' form and read by TO_DATE as dd/MM/yyyy. Because it is not a placeholder, both
                ' branches have exactly two ? marks and bind ptno then mhCode.
                strSql = strSql & "  AND (TO_DATE ('" & bmdDate & "','dd/MM/yyyy') BETWEEN PTD_VALIDFROM AND PTD_VALIDTO)"
            End If
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", ptno & "")
            cmd.Parameters.AddWithValue("?", mhCode & "")
            ' When several rows match, only the first row's value is returned; when none match,
            ' the result is an empty string.
            pType = cmd.ExecuteScalar & ""
            Return pType
        Catch ex As Exception
            da.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads whether a user holds the process right on the module for editing an approved payment
    ''' type under a given option code.
    ''' </summary>
    Public Function GetPaymentChangeType(ByVal usCode As String, ByVal phCode As String) As String
        Dim da As New AppSettings()
        Dim cmd As New OleDb.OleDbCommand()
        Dim cn As New OleDb.OleDbConnection()
        Dim objDbFunctions As New ClassDbFunctions
        Dim strSql As String = ""
        Try

            Dim pType As String = ""

            cn.ConnectionString = da.GetConnectionString()
            cn.Open()

            cmd.Connection = cn

            strSql = "select NVL(rtc_process,'N') is_change_paytype from modules, rights where "
            strSql = strSql & " modules.mo_code = rights.mo_code and rights.US_CODE = ? and "
            ' The module option is 'PH' followed by phCode, so phCode 01 looks for moc_option
            ' PH01. The description must match the literal exactly.
            strSql = strSql & " modules.moc_option = 'PH' || ?  and modules.moc_desc = 'EDITING APPROVED PAYMENT TYPE'"

            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", usCode & "")
            cmd.Parameters.AddWithValue("?", phCode & "")
            ' A null rtc_process reads as 'N'. When the user has no rights row for that module,
            ' the scalar is Nothing and the method returns an empty string, which callers must
            ' handle separately from 'N'.
            pType = cmd.ExecuteScalar & ""
            Return pType

        Catch ex As Exception
            da.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
