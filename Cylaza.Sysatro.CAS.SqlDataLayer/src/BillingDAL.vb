' Reads billing lookup data from a relational database over OLE DB: active customers, packages,
' procedure request headers and lines for a patient, a searchable procedure list, and a bill
' number computed by a database function. Every method opens its own connection from
' AppSettings.GetConnectionString, builds SQL text by concatenating inputs with single quotes
' doubled, then loads a DataTable or reads one scalar, and disposes the command and connection in
' Finally. On failure each method logs the type name, method name, message and current request URL
' through AppSettings.SaveTextToFile. The two customer lookups and the package lookup then rethrow
' wrapped; the rest return Nothing, so callers must test for Nothing. No state is shared between
' calls, and logging reads HttpContext.Current.Request, so the methods expect to run inside a web
' request.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BillingDAL


    ''' <summary>
    ''' Returns CU_CODE and CUC_NAME for customers whose CUC_STATUS is 'Y', sorted by name, or an
    ''' empty table when none match; failures are logged and rethrown rather than returned as
    ''' Nothing.
    ''' </summary>
    Function GetCustomer() As DataTable
        Dim tmpAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim dataClass As New ClassDbFunctions
        Dim Command As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlquery As String = ""
        Try
            ' A new connection is opened for every call, so nothing stays open between calls to
            ' this class.
            conn.ConnectionString = tmpAppSettings.GetConnectionString()
            conn.Open()
            Command.Connection = conn
            sqlquery = " SELECT CU_CODE,CUC_NAME"
            sqlquery &= " FROM CUSTOMER "
            sqlquery &= "  where  CUC_STATUS ='Y'"
            sqlquery &= " order by  CUC_NAME ASC"

            Command.CommandText = sqlquery
            ' Load reads the whole result set, and the Using block closes the reader before the
            ' connection is closed on the next step.
            Using reader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(reader)
            End Using
            conn.Close()

            Return dt
        Catch ex As Exception
            ' The log text needs HttpContext.Current to be set; the request URL is read from it
            ' while building the message.
            tmpAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so callers can still see the
            ' database error.
            Throw New Exception("Failed to BillingDAL GetCustomer.", ex)
        Finally
            Command.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Evaluates the database function GEN_BILLNO once by selecting it from the single-row DUAL
    ''' table, passing the five arguments as quoted string literals in the order given.
    ''' </summary>
    Function GenerateBillNo(ByVal v_oucode As String, ByVal v_rpccacr As String, _
                            ByVal v_patient As String, ByVal v_out As String, _
                            ByVal v_billno As String) As String
        Dim tmpAppSettings As New AppSettings
        Dim strbillNo As String = ""
        Dim dataClass As New ClassDbFunctions
        Dim Command As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlquery As String = ""
        Try
            conn.ConnectionString = tmpAppSettings.GetConnectionString()
            conn.Open()
            Command.Connection = conn
            ' Each argument has every single quote doubled so it stays inside its literal, e.g.
            ' AB'C is sent as 'AB''C'.
            sqlquery = "SELECT GEN_BILLNO('" & Replace(v_oucode, "'", "''") & "','" & Replace(v_rpccacr, "'", "''") & "','" & Replace(v_patient, "'", "''") & "','" & Replace(v_out, "'", "''") & "','" & Replace(v_billno, "'", "''") & "') FROM DUAL"
            Command.CommandText = sqlquery

            ' ExecuteScalar returns an Object; concatenating with "" converts it to String and
            ' turns Nothing into an empty string.
            strbillNo = Command.ExecuteScalar() & ""
            Return strbillNo

        Catch ex As Exception
            tmpAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            ' Nothing marks failure, which callers can tell apart from an empty bill number ("").
            Return Nothing
        Finally
            Command.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads the detail lines of one procedure request, selecting PATPROCDREQDET rows whose PR_SLNO
    ''' equals _PtNo, with descriptions joined in by lookups.
    ''' </summary>
    Function GetAllDataByPatientNo(_PtNo As String) As DataTable
        Dim tmpAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim dataClass As New ClassDbFunctions
        Dim Command As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlquery As String = ""
        Try
            conn.ConnectionString = tmpAppSettings.GetConnectionString()
            conn.Open()
            Command.Connection = conn
            ' Slno and ItemSlno use the same ordering, so they always hold the same number; three
            ' rows with increasing pickup dates get 1, 2, 3 in both columns.
            sqlquery = "  SELECT  ROW_NUMBER() OVER (ORDER BY USD_PICKUPDATE ASC) AS Slno,ROW_NUMBER() OVER (ORDER BY USD_PICKUPDATE ASC) AS ItemSlno, PR_SLNO,    "
            sqlquery &= "         PD_CODE AS ProcedureCode,    "
            ' Each description lookup is a correlated subquery, so a code with no matching row
            ' yields a null description rather than dropping the line.
            sqlquery &= "         (SELECT PDC_DESC FROM PRODESCRIPTION WHERE patprocdreqdet.PD_CODE = PRODESCRIPTION.PD_CODE)AS Procedure,    "
            sqlquery &= "             PRN_QTY AS Qty,PP_CODE AS PickTimeCode, "
            sqlquery &= "            (SELECT PPC_DESC FROM PICKUPTIME WHERE patprocdreqdet.PP_CODE = PICKUPTIME.PP_CODE) AS PickTime, "
            sqlquery &= "            PPC_CODE AS PickContainerCode, "
            sqlquery &= "            (SELECT PPC_CONTAINER FROM PICKUPCONTAINERS WHERE patprocdreqdet.PPC_CODE = PICKUPCONTAINERS.PPC_CODE) AS PickContainer, "
            ' PickDate is returned as DD/MM/YYYY text, a null priority becomes 'L', Saved=1,
            ' Removed=0 and Edited=0 are constants on every row, and BMC_SLNO is reduced to 'Y'
            ' when a value is present and 'N' when it is null.
            sqlquery &= "              USC_PICKUPUSERCODE AS PickBy,TO_CHAR(USD_PICKUPDATE,'DD/MM/YYYY') AS PickDate,NVL(TRIM(PROCEDURE_PRIORITY),'L') AS Priority,1 as Saved,0 as Removed,0 as Edited,nvl2(PATPROCDREQDET.BMC_SLNO,'Y','N') BMC_SLNO,PAC_MARK"
            sqlquery &= "    FROM  PATPROCDREQDET     "
            sqlquery &= "             WHERE PR_SLNO = '" & Replace(_PtNo, "'", "''") & "'"

            Command.CommandText = sqlquery
            Using reader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(reader)
            End Using
            ' No explicit Close here; the Dispose in Finally closes the connection after the
            ' return value is set.
            Return dt
        Catch ex As Exception
            tmpAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            ' Returns Nothing instead of rethrowing, so an empty table means no lines and Nothing
            ' means the query failed.
            Return Nothing
        Finally
            Command.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns request headers for the given Pt_No and Ip_no pair, skipping rows whose PRC_CANCEL
    ''' is set, newest procedure date first.
    ''' </summary>
    Function GetMasterDataByPatientNoandId(_PtNo As String, _IpNo As String) As DataTable
        Dim tmpAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim dataClass As New ClassDbFunctions
        Dim Command As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sqlquery As String = ""
        Try
            conn.ConnectionString = tmpAppSettings.GetConnectionString()
            conn.Open()
            Command.Connection = conn
            ' Slno is numbered by PR_SLNO descending, which is independent of the final ORDER BY
            ' PRD_DATE DESC, so Slno need not run 1, 2, 3 down the returned rows.
            sqlquery = "  SELECT ROW_NUMBER() OVER(ORDER BY PR_SLNO DESC) AS Slno, "
            sqlquery &= "         PR_SLNO AS ReqNo, DO_CODE AS DoctorCode,   "
            sqlquery &= "        (SELECT "
            sqlquery &= "             DOC_NAME "
            sqlquery &= "            FROM DOCTOR "
            sqlquery &= "            WHERE DOCTOR.DO_CODE = PATPROCDREQMST.DO_CODE) AS DoctorName ,LB_CODE AS OutletCode,"
            sqlquery &= "            (SELECT "
            sqlquery &= "              BCC_DESC"
            sqlquery &= "    FROM BILLCOUNTER   "
            ' The outlet name is looked up in BILLCOUNTER by matching its OU_CODE to the header's
            ' LB_CODE.
            sqlquery &= "             WHERE BILLCOUNTER.OU_CODE = PATPROCDREQMST.LB_CODE) AS OutletName,PRD_DATE AS ProcedureDate "
            sqlquery &= "           FROM PATPROCDREQMST "
            sqlquery &= "             WHERE Pt_No = '" & Replace(_PtNo, "'", "''") & "' "
            sqlquery &= "             AND Ip_no = '" & Replace(_IpNo, "'", "''") & "' AND PRC_CANCEL IS NULL ORDER BY PRD_DATE DESC"

            Command.CommandText = sqlquery
            Using reader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            tmpAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            Command.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns customers active in both CUSTOMER and CUSTOMER_MULTI for the head office code held
    ''' in Session("HoCode"), so it needs an HTTP session as well as a request.
    ''' </summary>
    Public Function GetDatatableForCustomer(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim list As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sqlquery As String = ""
        Dim tmpAppSettings As New AppSettings
        Dim dataClass As New ClassDbFunctions
        Dim command As New OleDbCommand
        Dim conn As New OleDbConnection

        Try
            conn.ConnectionString = tmpAppSettings.GetConnectionString()
            conn.Open()
            command.Connection = conn
            sqlquery = " SELECT  CUSTOMER.CU_CODE ,   CUSTOMER.CUC_NAME,nvl(CUSTOMER_MULTI.CUC_BLACKLISTED,'N') CUC_BLACKLISTED,"
            ' Line feeds and carriage returns are stripped from the GSTIN, and a null blacklist or
            ' IGST flag is returned as 'N'.
            sqlquery &= " replace(replace(CUSTOMER.CUC_GSTIN,chr(10),''),chr(13),'') CUC_GSTIN,nvl(CUC_APPLYIGST,'N') CUC_APPLYIGST  "
            sqlquery &= " FROM CUSTOMER,CUSTOMER_MULTI  WHERE  CUSTOMER.CUC_STATUS = 'Y'     "
            sqlquery &= " AND  CUSTOMER.CU_CODE=CUSTOMER_MULTI.CU_CODE and CUSTOMER_MULTI.CUC_STATUS='Y'    "
            sqlquery = sqlquery & " AND  CUSTOMER_MULTI.MH_CODE='" & Replace(CStr(System.Web.HttpContext.Current.Session("HoCode")), "'", "''") & "'   "

            ' The filter is appended as is after " And ", without quote doubling, so the caller
            ' must supply a complete, already escaped condition, e.g. "CUSTOMER.CU_CODE='C1'"
            ' gives "... And CUSTOMER.CU_CODE='C1' ORDER BY ...".
            If sFilterConditions.Length > 0 Then
                sqlquery &= " And " & sFilterConditions
            End If

            sqlquery &= "  ORDER BY CUSTOMER.CUC_NAME    ASC   "

            command.CommandText = sqlquery

            Using reader As OleDbDataReader = command.ExecuteReader()
                dt.Load(reader)
            End Using
            conn.Close()
            Return dt

        Catch ex As Exception
            tmpAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetDatatableForCustomer.", ex)

        Finally
            command.Dispose()
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns active packages of type 'B' sorted by description; a null pkc_status counts as 'N'
    ''' and is excluded.
    ''' </summary>
    Public Function GetDatatableForPackage(Optional ByVal sFilterConditions As String = "", Optional ByRef paymentType As String = "") As DataTable
        Dim list As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim sqlquery As String = ""
        Dim tmpAppSettings As New AppSettings
        Dim dataClass As New ClassDbFunctions
        Dim command As New OleDbCommand
        Dim conn As New OleDbConnection

        Try
            conn.ConnectionString = tmpAppSettings.GetConnectionString()
            conn.Open()
            command.Connection = conn
            sqlquery = "SELECT PK_CODE, PKC_DESC"
            sqlquery &= " FROM PACKAGEMASTER where  nvl(pkc_status,'N')='Y' "
            sqlquery &= "and  pkc_type='B' "
            ' Same rule as the customer filter: the condition goes into the SQL unchanged after "
            ' And ".
            If sFilterConditions.Length > 0 Then
                sqlquery &= " And " & sFilterConditions
            End If
            sqlquery &= " order by PKC_DESC"

            command.CommandText = sqlquery

            Using reader As OleDbDataReader = command.ExecuteReader()
                dt.Load(reader)
            End Using
            conn.Close()
            Return dt

        Catch ex As Exception
            tmpAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetDatatableForPackage.", ex)

        Finally
            command.Dispose()
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Works in three steps on one connection: read the outlet's item flag, read the outlet's bill
    ''' settings, then query active procedures for MhCode, narrowed by outlet and search text.
    ''' </summary>
    Function GetProcedureList(ByVal MhCode As String, ByVal OuCode As String, Optional Searchval As String = "") As DataTable
        Dim tmpAppSettings As New AppSettings
        Dim dts As New DataTable
        Dim dt As New DataTable
        Dim sqlquery As String = ""
        Dim aliasstatus As String = ""
        Dim catselbasis As String = ""
        Dim dataClass As New ClassDbFunctions
        Dim Command As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim outletstatus As Char
        Try
            conn.ConnectionString = tmpAppSettings.GetConnectionString()
            conn.Open()
            Command.Connection = conn
            ' ExecuteScalar keeps only the first column of the first row, and assigning the string
            ' to a Char keeps its first character.
            sqlquery = " Select NVL(OUTLETWISE_ITEMS,'N'), NVL(OUTLETWISE_ITEMS,'N')  FROM BILLCOUNTER "
            sqlquery = sqlquery & "where   OU_CODE= '" & Replace(OuCode, "'", "''") & "' and MH_CODE ='" & Replace(MhCode, "'", "''") & "'"
            Command.CommandText = sqlquery
            outletstatus = Command.ExecuteScalar()

            ' When the settings table has rows, the alias mode comes from the first row; with no
            ' rows aliasstatus stays "", which sends the search to the description branch below.
            dts = GetBillSettingsDetails(OuCode)
            If dts.Rows.Count > 0 Then
                aliasstatus = dts.Rows(0)("bcc_aliasentryinbilling").ToString
                catselbasis = dts.Rows(0)("bcn_item_catg_selection").ToString
            End If
            sqlquery = "SELECT  ROW_NUMBER() OVER (ORDER BY VW_PRODESCRIPTION.pd_code ASC)  AS Slno ,"
            sqlquery &= "  VW_PRODESCRIPTION.pd_code,  "
            sqlquery &= "  VW_PRODESCRIPTION.PDC_DESC,  "
            sqlquery &= "  VW_PRODESCRIPTION.PDC_ALIAS, "
            sqlquery &= "  VW_PRODESCRIPTION.PDN_RATE,  "
            sqlquery &= "  procategory.PCC_DESC, NVL(procategory.PCC_TYPE,'')PCC_TYPE,  "
            sqlquery &= "  'N' insured, "
            ' insured, SC_APPROVALREQ and sc_code are constants on every row, cpt_code defaults to
            ' a single space, and a null zero-rate flag becomes 'N'.
            sqlquery &= "  'N' SC_APPROVALREQ ,'' sc_code ,nvl(VW_PRODESCRIPTION.cpt_code,' ') cpt_code, NVL(VW_PRODESCRIPTION.PDC_ALLOWZERORATE,'N') ALLOWZERORATE "
            sqlquery &= "  FROM   VW_PRODESCRIPTION,procategory,progroup "
            ' The comma joins link each procedure to its group and the group to its category, so
            ' procedures without a matching group or category are left out.
            sqlquery &= " WHERE ( procategory.pc_code =progroup.pc_code ) AND(progroup.pg_code =VW_PRODESCRIPTION.pg_code) AND ( VW_PRODESCRIPTION.PDC_STATUS = 'Y')  AND (VW_PRODESCRIPTION.MH_CODE = '" & Replace(MhCode, "'", "''") & "')"

            ' Only a flag of 'Y' limits the list to procedures of this outlet; any other value
            ' returns procedures from all outlets of MhCode.
            If outletstatus = "Y" Then
                sqlquery = sqlquery & "  AND (VW_PRODESCRIPTION.OU_CODE = '" & Replace(OuCode, "'", "''") & "') "
            End If

            ' In alias mode 'C' with non-empty search text, the text is matched against OPD_CODE
            ' and the description joined by two spaces, or against pd_code.
            If Searchval.Trim.Length > 0 And aliasstatus = "C" Then
                ' The search text is upper-cased, commas become spaces and quotes are doubled, so
                ' "xr,chest" is searched as LIKE '%XR CHEST%'.
                sqlquery = sqlquery & " AND (VW_PRODESCRIPTION.OPD_CODE  || '  ' ||  VW_PRODESCRIPTION.PDC_DESC LIKE '%" & Searchval.ToUpper.Replace(",", " ").Replace("'", "''") & "%'"
                sqlquery = sqlquery & " OR VW_PRODESCRIPTION.pd_code LIKE '%" & Searchval.ToUpper.Replace(",", " ").Replace("'", "''") & "%')"
            Else
                ' With an empty search the pattern is '%%', which matches any non-null description
                ' or code, so the whole list is returned.
                sqlquery = sqlquery & " AND (VW_PRODESCRIPTION.PDC_DESC LIKE '%" & Searchval.ToUpper.Replace(",", " ").Replace("'", "''") & "%'"
                sqlquery = sqlquery & " OR VW_PRODESCRIPTION.pd_code LIKE '%" & Searchval.ToUpper.Replace(",", " ").Replace("'", "''") & "%')"
            End If
            sqlquery &= "  ORDER BY  VW_PRODESCRIPTION.PDC_DESC ASC "

            Command.CommandText = sqlquery
            Using reader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt

        Catch ex As Exception
            tmpAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
            ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            ' Returns Nothing on failure, as GenerateBillNo and the patient lookups do, so callers
            ' must test for Nothing before reading rows.
            Return Nothing
        Finally
            Command.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
