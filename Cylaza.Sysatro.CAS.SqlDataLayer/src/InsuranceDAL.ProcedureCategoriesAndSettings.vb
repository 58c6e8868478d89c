' Each public method here opens its own OLE DB connection, builds an Oracle-style SQL string with
' positional ? parameters, and loads the rows into a DataTable. The procedure-category lookups
' wrap that table in a DataSet, and FormatDecimal turns a single scalar into a format string. On
' any exception a method logs the error and the request URL through AppSettings.SaveTextToFile and
' returns Nothing, so callers must test for Nothing before reading rows. Several methods branch on
' the session value "CentralHospital" and then filter by the session's "HoCode". The category
' queries share BindInList, which expands a comma-separated list into placeholders. OLE DB binds ?
' markers by position, so every AddWithValue call must happen in the same order as its ? appears
' in the final text.
#Region "Imports"

Imports System.Data

Imports System.Data.OleDb

Imports System.Web

#End Region

Partial Public Class InsuranceDAL

#Region "Variables"

#End Region

#Region "Methods"


#Region "Public"

#Region "Dashboard"

    ''' <summary>
    ''' Returns the active dashboards that a user group may see in one module. Columns set per group
    ''' in DASHBOARDRIGHTS override the master defaults through NVL, so a rights row with a null
    ''' DRC_GRAPHTYPE falls back to DBC_DEFAULTGRAPHTYPE. A null UserGrp or CModule is bound as an
    ''' empty string.
    ''' </summary>
    Public Function GetDashboardSettings(ByVal UserGrp As String, ByVal CModule As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim conWorkFlow As New OleDbConnection
        Dim cmdWorkFlow As New OleDbCommand
        Dim appData As New DataTable
        Dim strSQLQuery As String = ""
        Dim strSQLDisplayName As String = ""

        Try
            conWorkFlow.ConnectionString = AppSettings.GetConnectionString
            conWorkFlow.Open()

            sClinicalUser = AppSettings.GetClinicalUser()

            cmdWorkFlow.Connection = conWorkFlow

            strSQLQuery = " SELECT DASHBOARDMASTER.DB_CODE, "
            strSQLQuery += "       DASHBOARDMASTER.DBC_DISPLAYNAME, "
            strSQLQuery += "       DASHBOARDMASTER.DBC_DASHBOARDNOTE, "
            ' Joins the display name, a line feed and the note into one column; Oracle's || treats
            ' a null side as empty, so a missing note still yields the name.
            strSQLQuery += "       (   DASHBOARDMASTER.DBC_DISPLAYNAME "
            strSQLQuery += "        || CHR (10) "
            strSQLQuery += "        || DASHBOARDMASTER.DBC_DASHBOARDNOTE) "
            strSQLQuery += "          DASHBOARDNAOTES, "
            strSQLQuery += "       NVL (DASHBOARDRIGHTS.DRN_DISPLAYORDER, "
            strSQLQuery += "            DASHBOARDMASTER.DBN_DEFAULTORDER) "
            strSQLQuery += "          DISPLAYORDER, "
            strSQLQuery += "       NVL (DASHBOARDRIGHTS.DRC_GRAPHTYPE, "
            strSQLQuery += "            DASHBOARDMASTER.DBC_DEFAULTGRAPHTYPE) "
            strSQLQuery += "          GRAPHTYPE, "
            strSQLQuery += "       NVL (DASHBOARDRIGHTS.DRC_GRAPHDIMENSION, "
            strSQLQuery += "            DASHBOARDMASTER.DBC_GRAPHDIMENSION) "
            strSQLQuery += "          GRAPHDIMENSION, "
            strSQLQuery += "          DBC_UNIQUEID "
            strSQLQuery += "  FROM DASHBOARDMASTER, DASHBOARDRIGHTS "
            strSQLQuery += " WHERE     DASHBOARDMASTER.DB_CODE = DASHBOARDRIGHTS.DB_CODE "
            ' Each parameter is added right after its ? is appended, which keeps the binding order
            ' in step with the text.
            strSQLQuery += "       AND DASHBOARDRIGHTS.UG_KEY = ? "
            cmdWorkFlow.Parameters.AddWithValue("?", If(UserGrp, ""))
            strSQLQuery += "       AND DASHBOARDMASTER.CMODULE = ? "
            cmdWorkFlow.Parameters.AddWithValue("?", If(CModule, ""))
            ' A dashboard with a null DBC_ACTIVE counts as inactive and is left out.
            strSQLQuery += "       AND NVL (DASHBOARDMASTER.DBC_ACTIVE, 'N') = 'Y' "
            ' Sorts by the fifth select column, DISPLAYORDER; adding or moving a column ahead of
            ' it changes the sort key.
            strSQLQuery += "       ORDER BY  5 "

            cmdWorkFlow.CommandText = strSQLQuery
            ' The Using block disposes the reader before the connection is closed below.
            Using dReader As OleDbDataReader = _
            cmdWorkFlow.ExecuteReader

                appData.Load(dReader)
            End Using

            conWorkFlow.Close()

            Return appData

        Catch ex As Exception
            ' Builds the log text from reflection and the current request's raw URL, so this
            ' handler expects to run inside an ASP.NET request.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Logs the SQL text without its parameter values, so the failing statement can be read
            ' in the log.
            AppSettings.SaveTextToFile(strSQLQuery, Nothing, "", "")

            ' Failure returns Nothing rather than an empty table, so a caller can tell an error
            ' from a query with no rows.
            Return Nothing
        Finally
            ' Finally disposes the command and the connection on every path, including after a
            ' caught exception.
            cmdWorkFlow.Dispose()
            conWorkFlow.Dispose()

        End Try

    End Function
#End Region

    ''' <summary>
    ''' Returns BMC_slno values for one patient, doctor, procedure code and insurance request
    ''' serial. The SQL binds the arguments in the order docode, ptno, pdcode, ProcSlno, not in
    ''' their signature order, and the AddWithValue calls follow the SQL.
    ''' </summary>
    Public Function GetBmcValueByProcedure(ByVal ptno As String, ByVal docode As String, ByVal pdcode As String, ByVal ProcSlno As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim conWorkFlow As New OleDbConnection
        Dim cmdWorkFlow As New OleDbCommand
        Dim appData As New DataTable
        Dim strSQLQuery As String = ""
        Dim strSQLDisplayName As String = ""

        Try
            conWorkFlow.ConnectionString = AppSettings.GetConnectionString
            conWorkFlow.Open()

            sClinicalUser = AppSettings.GetClinicalUser()

            cmdWorkFlow.Connection = conWorkFlow
            'For Procedures
            strSQLQuery = "Select p.BMC_slno"
            strSQLQuery += "  FROM PATPROCDREQMST p,"
            strSQLQuery += " INSPROCREQmst m,"
            strSQLQuery += " patprocdreqdet d"

            strSQLQuery += " WHERE p.do_code       = ? "
            cmdWorkFlow.Parameters.AddWithValue("?", If(docode, ""))
            strSQLQuery += " AND p.pt_no           = ? "
            cmdWorkFlow.Parameters.AddWithValue("?", If(ptno, ""))
            strSQLQuery += " AND d.PD_CODE         = ? "
            cmdWorkFlow.Parameters.AddWithValue("?", If(pdcode, ""))
            strSQLQuery += " AND m.INC_SLNO        = ? "
            cmdWorkFlow.Parameters.AddWithValue("?", If(ProcSlno, ""))
            ' Keeps only detail rows that have an insurance approval date but no approval code
            ' yet.
            strSQLQuery += " AND d.ins_approvalcode IS NULL "
            strSQLQuery += " AND d.INS_APPDATE    IS NOT NULL "
            ' Links the detail rows to their request by PR_SLNO, and the insurance request to the
            ' procedure request by patient, doctor and OU_CODE. If several rows match, all are
            ' returned, with the latest INS_APPDATE first.
            strSQLQuery += " AND p.PR_SLNO         = d.PR_SLNO "
            strSQLQuery += "and m.PT_NO     =   p.PT_NO "
            strSQLQuery += "and m.DO_CODE   =   p.DO_CODE "
            strSQLQuery += "and m.OU_CODE   =   p.OU_CODE "
            strSQLQuery += "order by d.INS_APPDATE desc"

            cmdWorkFlow.CommandText = strSQLQuery
            Using dReader As OleDbDataReader = _
            cmdWorkFlow.ExecuteReader

                appData.Load(dReader)
            End Using

            conWorkFlow.Close()

            Return appData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            AppSettings.SaveTextToFile(strSQLQuery, Nothing, "", "")

            Return Nothing
        Finally
            cmdWorkFlow.Dispose()
            conWorkFlow.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns one row from dual with three scalar subqueries: patient name, insurer description
    ''' and TPA name, each passed through initcap. A code with no match gives a null in that column
    ''' but still one row. A subquery matching more than one row makes Oracle raise an error, which
    ''' is logged, and the method returns Nothing.
    ''' </summary>
    Public Function GetInsuranceDetailsForCheckList(ByVal ptno As String, ByVal insCode As String, ByVal tpCode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim conWorkFlow As New OleDbConnection
        Dim cmdWorkFlow As New OleDbCommand
        Dim appData As New DataTable
        Dim strSQLQuery As String
        Dim strSQLDisplayName As String = ""
        Dim wfgroup As String = ""

        strSQLQuery = ""

        Try
            conWorkFlow.ConnectionString = AppSettings.GetConnectionString
            conWorkFlow.Open()
            cmdWorkFlow.Connection = conWorkFlow


            strSQLQuery = "SELECT "
            ' The salutation alias and the name are joined with '.' before initcap. For example,
            ' alias 'mr' and name 'TEST PATIENT' give 'Mr.Test Patient'.
            strSQLQuery &= "  (SELECT initcap((select salutation.sac_alias from salutation where salutation.sa_code = patient.sa_code) || '.' ||ptc_ptname) ptname FROM patient WHERE pt_no=? "
            ' Parameters are added in subquery order: patient, then insurer, then TPA.
            cmdWorkFlow.Parameters.AddWithValue("?", If(ptno, ""))
            strSQLQuery &= "  ) pname, "
            strSQLQuery &= "  (SELECT initcap(inc_desc) incname FROM insurancemaster WHERE in_code=? "
            cmdWorkFlow.Parameters.AddWithValue("?", If(insCode, ""))
            strSQLQuery &= "  )iname, "
            strSQLQuery &= "  (SELECT initcap(tpa_name) tp_name FROM TPAMASTER WHERE TP_Code=? "
            cmdWorkFlow.Parameters.AddWithValue("?", If(tpCode, ""))
            strSQLQuery &= "  )tname "
            strSQLQuery &= "FROM dual"


            cmdWorkFlow.CommandText = strSQLQuery
            Using dReader As OleDbDataReader = cmdWorkFlow.ExecuteReader
                appData.Load(dReader)
            End Using

            conWorkFlow.Close()
            Return appData

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            AppSettings.SaveTextToFile(strSQLQuery, Nothing, "", "")
            Return Nothing
        Finally
            cmdWorkFlow.Dispose()
            conWorkFlow.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns INC_COPAYDED_SPLIT for an active insurer code. A session without CentralHospital =
    ''' "Y" takes the simpler single-table query.
    ''' </summary>
    Public Function GetTopUpInsurance(ByVal insurCode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim conWorkFlow As New OleDbConnection
        Dim cmdWorkFlow As New OleDbCommand
        Dim appData As New DataTable
        Dim sSql As String = ""
        Try
            conWorkFlow.ConnectionString = AppSettings.GetConnectionString
            conWorkFlow.Open()

            cmdWorkFlow.Connection = conWorkFlow
            ' For a central hospital, the insurer must belong to a customer that is active in
            ' CUSTOMER_MULTI for the session's HoCode. If HoCode is missing from the session,
            ' ToString throws, and the method logs the error and returns Nothing.
            If HttpContext.Current.Session("CentralHospital") = "Y" Then
                sSql = "select INC_COPAYDED_SPLIT  "
                sSql += " FROM  insurancemaster,CUSTOMER_MULTI cusm "
                sSql += " WHERE  "
                sSql += " IN_CODE=? "
                cmdWorkFlow.Parameters.AddWithValue("?", If(insurCode, ""))
                sSql += "  AND cusm.MH_CODE    =? "
                cmdWorkFlow.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                sSql += "  AND cusm.CUC_STATUS ='Y' AND insurancemaster.CU_CODE=cusm.CU_CODE and INC_Status='Y' "
            Else
                sSql = "select INC_COPAYDED_SPLIT  "
                sSql += " FROM  insurancemaster "
                sSql += " WHERE  "
                sSql += " IN_CODE=? "
                cmdWorkFlow.Parameters.AddWithValue("?", If(insurCode, ""))
                sSql += "  and INC_Status='Y' "
            End If

            cmdWorkFlow.CommandText = sSql
            Using dReader As OleDbDataReader = cmdWorkFlow.ExecuteReader
                appData.Load(dReader)
            End Using
            conWorkFlow.Close()
            Return appData
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdWorkFlow.Dispose()
            conWorkFlow.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns every column of insuranceparam. For a central hospital, only the rows for the
    ''' session's HoCode are returned; otherwise the whole table comes back.
    ''' </summary>
    Public Function GetInsurancePeriodRange() As DataTable
        Dim AppSettings As New AppSettings
        Dim conWorkFlow As New OleDbConnection
        Dim cmdWorkFlow As New OleDbCommand
        Dim appData As New DataTable
        Dim sSql As String = ""
        Try
            conWorkFlow.ConnectionString = AppSettings.GetConnectionString
            conWorkFlow.Open()

            cmdWorkFlow.Connection = conWorkFlow
            If HttpContext.Current.Session("CentralHospital") = "Y" Then
                ' Select * means the returned columns follow the table definition, so callers read
                ' columns by name.
                sSql = "select *  "
                sSql += " FROM  insuranceparam "
                sSql += " WHERE  "
                sSql += "   MH_CODE    =? "
                cmdWorkFlow.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            Else
                sSql = "select *  "
                sSql += " FROM  insuranceparam "
            End If

            cmdWorkFlow.CommandText = sSql
            Using dReader As OleDbDataReader = cmdWorkFlow.ExecuteReader
                appData.Load(dReader)
            End Using
            conWorkFlow.Close()
            Return appData
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdWorkFlow.Dispose()
            conWorkFlow.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Returns a .NET numeric format string chosen from the hospital's configured decimal places,
    ''' not a number.
    ''' </summary>
    Public Function FormatDecimal() As String
        Dim AppSettings As New AppSettings
        Dim conWorkFlow As New OleDbConnection
        Dim cmdWorkFlow As New OleDbCommand
        Dim appData As New DataTable
        Dim sSql As String = ""
        Dim decimalValue As Object

        Try
            conWorkFlow.ConnectionString = AppSettings.GetConnectionString
            conWorkFlow.Open()
            cmdWorkFlow.Connection = conWorkFlow

            ' NVL makes a null hon_decimal read as 0, which selects the two-place format.
            ' ExecuteScalar takes the first column of the first row only.
            sSql = "select nvl(hon_Decimal,0) hon_decimal from hospital"
            cmdWorkFlow.CommandText = sSql

            decimalValue = cmdWorkFlow.ExecuteScalar()

            conWorkFlow.Close()

            ' For example, hon_decimal 3 gives "#0.000", so 12.5 formats as "12.500". A value of 2
            ' or less gives "#0.00", so 12.5 formats as "12.50". Any value above 2, such as 4,
            ' still gets three places.
            If Val(decimalValue) > 2 Then
                decimalValue = "#0.000"
            Else
                decimalValue = "#0.00"
            End If

            Return decimalValue

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            cmdWorkFlow.Dispose()
            conWorkFlow.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns a DataSet with one table of active procedure categories. Each row carries the OP and
    ''' IP copay percentages and the exclude limit for a policy, matched by insurer or TPA code. The
    ''' (+) outer joins keep categories that have no policy row; those rows show Status 'N' and zero
    ''' percentages.
    ''' </summary>
    Public Function GetProCategorypolicy(ByVal po_Code As String, ByVal code As String, ByVal codetype As String, strCond As String) As DataSet
        Dim AppSettings As New AppSettings
        Dim conWorkFlow As New OleDbConnection
        Dim cmdWorkFlow As New OleDbCommand
        Dim appData As New DataTable
        Dim dsProCat As New DataSet
        Dim sSql As String = ""
        ' A missing "Multi" application setting is treated as "N", which turns off the mh_code
        ' filter.
        Dim gmultival As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If IsNothing(gmultival) Then gmultival = "N"
        Try
            conWorkFlow.ConnectionString = AppSettings.GetConnectionString
            conWorkFlow.Open()

            cmdWorkFlow.Connection = conWorkFlow
            If HttpContext.Current.Session("CentralHospital") = "Y" Then
                If po_Code <> "" Then
                    ' The outer select numbers rows with Rownum after the inner ORDER BY has run,
                    ' so Slno follows the sorted description. This branch opens the subquery that
                    ' the text appended before the command runs closes.
                    sSql = "Select Rownum Slno,Pc_Code,Pcc_Desc,Op,Ip,ExMaxLimit,Status From ( "
                    sSql += "Select Procategory.Pc_Code,Initcap(Pcc_Desc) Pcc_Desc,Nvl(Cat_Opcopaymentper,0) Op, "
                    sSql += "Nvl(Cat_Ipcopaymentper,0) Ip, Nvl(CCC_EXCLUDELIMIT,0) ExMaxLimit,"
                    sSql += "Decode(Nvl(Categwisecopaymaster.Pc_Code,'N'),'N','N','Y') Status "
                    sSql += "From Procategory,Categwisecopaymaster "
                    sSql += "Where Procategory.Pc_Code = Categwisecopaymaster.Pc_Code(+) AND NVL(Procategory.PCC_STATUS,'N' )='Y' "
                    ' strCond "A" skips the type filter. Otherwise BindInList adds the type
                    ' parameters here, before po_Code, because the IN list comes earlier in the
                    ' text.
                    If strCond <> "A" Then sSql += "And Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ") "
                    sSql += "And Categwisecopaymaster.Po_Code(+) = ? "
                    cmdWorkFlow.Parameters.AddWithValue("?", po_Code)
                    ' codetype "I" matches on the insurer code; any other value matches on the TPA
                    ' code. Either way, the single code parameter comes next.
                    If codetype = "I" Then
                        sSql += "And Categwisecopaymaster.In_Code(+) = ? "
                    Else
                        sSql += "And Categwisecopaymaster.Tp_Code(+) = ? "
                    End If
                    cmdWorkFlow.Parameters.AddWithValue("?", If(code, ""))
                    If HttpContext.Current.Session("CentralHospital") = "Y" And gmultival = "Y" Then
                        sSql += " and mh_code in " & "(?) "
                        cmdWorkFlow.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    ' Grouping on every selected column removes duplicate rows that several
                    ' matching copay rows would otherwise produce.
                    sSql += "group by Procategory.Pc_Code,Pcc_Desc,Cat_Opcopaymentper,Cat_Ipcopaymentper,CCC_EXCLUDELIMIT,Categwisecopaymaster.Pc_Code "
                Else
                    ' With no policy code, every active category of the given types comes back
                    ' with zero copay and Status 'N'. strCond is bound here even when it is "A".
                    sSql = "Select Rownum Slno,Pcc_Desc,Pc_Code,Op,Ip,ExMaxLimit,Status From ( Select Initcap(Pcc_Desc) Pcc_Desc,Pc_Code,0 Op,0 Ip,0 ExMaxLimit,'N' Status From Procategory Where Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ") AND NVL(PCC_STATUS,'N' )='Y'"
                End If
            Else
                If po_Code <> "" Then
                    sSql = "Select Rownum Slno,Pc_Code,Pcc_Desc,Op,Ip,ExMaxLimit,Status From ( "
                    sSql += "Select Procategory.Pc_Code,Initcap(Pcc_Desc) Pcc_Desc,Nvl(Cat_Opcopaymentper,0) Op, "
                    sSql += "Nvl(Cat_Ipcopaymentper,0) Ip, Nvl(CCC_EXCLUDELIMIT,0) ExMaxLimit,"
                    sSql += "Decode(Nvl(Categwisecopaymaster.Pc_Code,'N'),'N','N','Y') Status "
                    sSql += "From Procategory,Categwisecopaymaster "
                    sSql += "Where Procategory.Pc_Code = Categwisecopaymaster.Pc_Code(+) AND NVL(Procategory.PCC_STATUS,'N' )='Y' "
                    If strCond <> "A" Then sSql += "And Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ") "
                    sSql += "And Categwisecopaymaster.Po_Code(+) = ? "
                    cmdWorkFlow.Parameters.AddWithValue("?", po_Code)
                    If codetype = "I" Then
                        sSql += "And Categwisecopaymaster.In_Code(+) = ? "
                    Else
                        sSql += "And Categwisecopaymaster.Tp_Code(+) = ? "
                    End If
                    cmdWorkFlow.Parameters.AddWithValue("?", If(code, ""))
                    If HttpContext.Current.Session("CentralHospital") = "Y" And gmultival = "Y" Then
                        sSql += " and mh_code in " & "(?) "
                        cmdWorkFlow.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                    End If
                    sSql += "group by Procategory.Pc_Code,Pcc_Desc,Cat_Opcopaymentper,Cat_Ipcopaymentper,CCC_EXCLUDELIMIT,Categwisecopaymaster.Pc_Code "
                Else
                    sSql = "Select Rownum Slno,Pcc_Desc,Pc_Code,Op,Ip,ExMaxLimit,Status From ( Select Initcap(Pcc_Desc) Pcc_Desc,Pc_Code,0 Op,0 Ip,0 ExMaxLimit,'N' Status From Procategory Where Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ") AND NVL(PCC_STATUS,'N' )='Y'"
                End If
            End If

            ' Closes the parenthesis opened by every branch above, so any new branch must open the
            ' same "From (" subquery.
            sSql += "Order By Initcap(Pcc_Desc))"

            cmdWorkFlow.CommandText = sSql
            Using dReader As OleDbDataReader = cmdWorkFlow.ExecuteReader
                appData.Load(dReader)
                ' The filled table is added to a new DataSet, which is what callers receive.
                dsProCat.Tables.Add(appData)
            End Using

            conWorkFlow.Close()

            Return dsProCat

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            cmdWorkFlow.Dispose()
            conWorkFlow.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Same shape as GetProCategorypolicy, but the copay values come from Ins_Categwisecopay,
    ''' matched on the insurance serial insslno. The type parameters from BindInList are bound
    ''' before insslno, following the text order.
    ''' </summary>
    Public Function GetProCategory(ByVal po_Code As String, ByVal code As String, ByVal codetype As String, strCond As String, ByVal insslno As String) As DataSet
        Dim AppSettings As New AppSettings
        Dim conWorkFlow As New OleDbConnection
        Dim cmdWorkFlow As New OleDbCommand
        Dim appData As New DataTable
        Dim dsProCat As New DataSet
        Dim sSql As String = ""
        Dim gmultival As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If IsNothing(gmultival) Then gmultival = "N"
        Try
            conWorkFlow.ConnectionString = AppSettings.GetConnectionString
            conWorkFlow.Open()

            cmdWorkFlow.Connection = conWorkFlow
            If HttpContext.Current.Session("CentralHospital") = "Y" Then
                If po_Code <> "" Then
                    sSql = "Select Rownum Slno,Pc_Code,Pcc_Desc,Op,Ip,ExMaxLimit,Status From ( "
                    sSql += "Select Procategory.Pc_Code,Initcap(Pcc_Desc) Pcc_Desc,Nvl(Ins_Opcopayper,0) Op, "
                    sSql += "Nvl(Ins_Ipcopayper,0) Ip, Nvl(Inc_EXCLUDELIMIT,0) ExMaxLimit,"
                    sSql += "Decode(Nvl(Ins_Categwisecopay.Pc_Code,'N'),'N','N','Y') Status "
                    sSql += "From Procategory,Ins_Categwisecopay "
                    sSql += "Where Procategory.Pc_Code = Ins_Categwisecopay.Pc_Code(+)  AND NVL(Procategory.PCC_STATUS,'N' )='Y'"
                    If strCond <> "A" Then sSql += "And Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ") "
                    sSql += "And Ins_Categwisecopay.ins_slno(+)=? "
                    cmdWorkFlow.Parameters.AddWithValue("?", If(insslno, ""))
                    sSql += "group by Procategory.Pc_Code,Pcc_Desc,Ins_Opcopayper,Ins_Ipcopayper,Inc_EXCLUDELIMIT,Ins_Categwisecopay.Pc_Code "
                Else
                    ' Without a policy code, the result lists active categories of the given types
                    ' with zero values, using the same outer Rownum numbering.
                    sSql = "Select Rownum Slno,Pcc_Desc,Pc_Code,Op,Ip,ExMaxLimit,Status From ( Select Initcap(Pcc_Desc) Pcc_Desc,Pc_Code,0 Op,0 Ip,0 ExMaxLimit,'N' Status From Procategory Where Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ") AND NVL(PCC_STATUS,'N' )='Y'"
                End If
            Else
                If po_Code <> "" Then
                    sSql = "Select Rownum Slno,Pc_Code,Pcc_Desc,Op,Ip,ExMaxLimit,Status From ( "
                    sSql += "Select Procategory.Pc_Code,Initcap(Pcc_Desc) Pcc_Desc,Nvl(Ins_Opcopayper,0) Op, "
                    sSql += "Nvl(Ins_Ipcopayper,0) Ip, Nvl(Inc_EXCLUDELIMIT,0) ExMaxLimit,"
                    sSql += "Decode(Nvl(Ins_Categwisecopay.Pc_Code,'N'),'N','N','Y') Status "
                    sSql += "From Procategory,Ins_Categwisecopay "
                    sSql += "Where Procategory.Pc_Code = Ins_Categwisecopay.Pc_Code(+)  AND NVL(Procategory.PCC_STATUS,'N' )='Y'"
                    If strCond <> "A" Then sSql += "And Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ") "
                    sSql += "And Ins_Categwisecopay.ins_slno(+)=? "
                    cmdWorkFlow.Parameters.AddWithValue("?", If(insslno, ""))
                    sSql += "group by Procategory.Pc_Code,Pcc_Desc,Ins_Opcopayper,Ins_Ipcopayper,Inc_EXCLUDELIMIT,Ins_Categwisecopay.Pc_Code "
                Else
                    sSql = "Select Rownum Slno,Pcc_Desc,Pc_Code,Op,Ip,ExMaxLimit,Status From ( Select Initcap(Pcc_Desc) Pcc_Desc,Pc_Code,0 Op,0 Ip,0 ExMaxLimit,'N' Status From Procategory Where Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ") AND NVL(PCC_STATUS,'N' )='Y'"
                End If
            End If

            ' Ends the inner query with its sort and closes the subquery opened in each branch.
            sSql += "Order By Initcap(Pcc_Desc))"

            cmdWorkFlow.CommandText = sSql
            Using dReader As OleDbDataReader = cmdWorkFlow.ExecuteReader
                appData.Load(dReader)
                dsProCat.Tables.Add(appData)
            End Using

            conWorkFlow.Close()

            Return dsProCat

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            cmdWorkFlow.Dispose()
            conWorkFlow.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Lists active categories with zero copay values and Status 'N', leaving out pc_Code when one
    ''' is given. strCond "A" means all types.
    ''' </summary>
    Public Function GetProCategory(ByVal strCond As String, Optional ByVal pc_Code As String = "") As DataSet
        Dim AppSettings As New AppSettings
        Dim conWorkFlow As New OleDbConnection
        Dim cmdWorkFlow As New OleDbCommand
        Dim appData As New DataTable
        Dim dsProCat As New DataSet
        Dim sSql As String = ""

        Try
            conWorkFlow.ConnectionString = AppSettings.GetConnectionString
            conWorkFlow.Open()

            cmdWorkFlow.Connection = conWorkFlow
            If HttpContext.Current.Session("CentralHospital") = "Y" Then
                If pc_Code <> "" Then
                    ' pc_Code is bound as one value, so "not in(?)" excludes exactly one code; a
                    ' comma-separated list would be compared as a single string. Its parameter is
                    ' added before the type list, following the text order.
                    sSql = "Select Rownum Slno,Pcc_Desc,Pc_Code,Op,Ip,ExMaxLimit,Status From ( Select Initcap(Pcc_Desc) Pcc_Desc,Pc_Code,0 Op,0 Ip,0 ExMaxLimit,'N' Status From Procategory Where pc_code not in(?) and NVL(PCC_STATUS,'N' )='Y'   "
                    cmdWorkFlow.Parameters.AddWithValue("?", pc_Code)
                    If strCond <> "A" Then sSql += " AND Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ")"
                Else
                    ' With no code to exclude, only the active-status filter and the optional type
                    ' filter apply.
                    sSql = "Select Rownum Slno,Pcc_Desc,Pc_Code,Op,Ip,ExMaxLimit,Status From ( Select Initcap(Pcc_Desc) Pcc_Desc,Pc_Code,0 Op,0 Ip,0 ExMaxLimit,'N' Status From Procategory Where   NVL(PCC_STATUS,'N' )='Y'   "
                    If strCond <> "A" Then sSql += " AND Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ")"
                End If

            Else
                If pc_Code <> "" Then
                    sSql = "Select Rownum Slno,Pcc_Desc,Pc_Code,Op,Ip,ExMaxLimit,Status From ( Select Initcap(Pcc_Desc) Pcc_Desc,Pc_Code,0 Op,0 Ip,0 ExMaxLimit,'N' Status From Procategory Where pc_code not in(?) and NVL(PCC_STATUS,'N' )='Y'   "
                    cmdWorkFlow.Parameters.AddWithValue("?", pc_Code)
                    If strCond <> "A" Then sSql += " AND Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ")"
                Else
                    sSql = "Select Rownum Slno,Pcc_Desc,Pc_Code,Op,Ip,ExMaxLimit,Status From ( Select Initcap(Pcc_Desc) Pcc_Desc,Pc_Code,0 Op,0 Ip,0 ExMaxLimit,'N' Status From Procategory Where   NVL(PCC_STATUS,'N' )='Y'   "
                    If strCond <> "A" Then sSql += " AND Pcc_Type In (" & BindInList(cmdWorkFlow, strCond) & ")"
                End If

            End If
            ' Closes the subquery so that the outer Rownum numbers rows in description order.
            sSql += " Order By Initcap(Pcc_Desc)) "

            cmdWorkFlow.CommandText = sSql
            Using dReader As OleDbDataReader = cmdWorkFlow.ExecuteReader
                appData.Load(dReader)
                dsProCat.Tables.Add(appData)
            End Using

            conWorkFlow.Close()

            Return dsProCat

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing

        Finally
            cmdWorkFlow.Dispose()
            conWorkFlow.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Turns a comma-separated list into a "?,?,..." placeholder string and adds one parameter per
    ''' item to cmd. It must be called at the exact point in SQL building where its placeholders go.
    ''' For example, "'OP', 'IP'" yields "?,?" with parameters OP and IP. A Nothing or empty list
    ''' yields one "?" bound to an empty string, which Oracle treats as NULL, so the IN list matches
    ''' nothing.
    ''' </summary>
    Private Shared Function BindInList(ByVal cmd As OleDbCommand, ByVal values As String) As String
        Dim placeholders As String = ""
        ' The split does not respect quotes, so a comma inside a quoted item splits that item in
        ' two.
        For Each item As String In If(values, "").Split(","c)
            Dim value As String = item.Trim()
            ' The length check keeps a lone "'" from being treated as enclosing quotes. Stripping
            ' the outer quotes and collapsing doubled '' back to ' undoes SQL-literal quoting, so
            ' the bound value is the raw text.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            ' A comma goes before every placeholder except the first.
            If placeholders <> "" Then placeholders &= ","
            placeholders &= "?"
            cmd.Parameters.AddWithValue("?", value)
        Next
        Return placeholders
    End Function

#End Region

#End Region

End Class
