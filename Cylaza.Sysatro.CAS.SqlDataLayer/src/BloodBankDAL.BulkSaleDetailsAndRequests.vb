' Reads and deletes blood-bank records in an Oracle database through OleDb for the BloodBankDAL
' partial class: hospital flags, blood groups, rescreening history, donor matches, nurses, bulk
' sales and blood requests. Each method opens its own connection from
' AppSettings.GetConnectionString and builds SQL text with positional ? placeholders. It binds
' values with AddWithValue in the order the placeholders appear, then loads rows into a DataTable
' or reads a single scalar. No state is shared between methods, and every Finally disposes the
' command and connection. Failures are logged through AppSettings.SaveTextToFile with the current
' request URL, and the method then returns Nothing or False instead of rethrowing.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class BloodBankDAL

    ''' <summary>
    ''' Returns True only when MULTIHOSPITAL has a row for the given code with
    ''' MHC_CANCELREMFROMMASTER set to 'Y'. A missing row, another flag value, or any error all give
    ''' False. MHCode has no declared type, so whatever object the caller passes is bound as the
    ''' parameter value.
    ''' </summary>
    Public Function DDLCancelRemakStatus(ByVal MHCode) As Boolean
        Dim SRQuery As String = ""
        Dim clsAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim DT As DataTable
        DT = New DataTable
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            SRQuery += "SELECT MH_CODE, "
            SRQuery += "  MHC_DESC "
            SRQuery += "FROM MULTIHOSPITAL "
            SRQuery += "WHERE MHC_CANCELREMFROMMASTER='Y' "
            SRQuery += "AND MH_CODE                  =?"
            cmd.CommandText = SRQuery
            ' OleDb ignores the "?" name and binds by position, so each AddWithValue must follow
            ' the order of the ? marks in the command text.
            cmd.Parameters.AddWithValue("?", MHCode)
            Using SR As OleDb.OleDbDataReader = cmd.ExecuteReader
                DT.Load(SR)
            End Using
            ' Only the presence of a row matters; the selected columns are never read.
            If DT.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so this catch expects the call to
            ' happen during a web request.
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active blood groups (BGC_STATUS 'Y') with their Rh code and a readable Rh label, or
    ''' Nothing if the query fails.
    ''' </summary>
    Public Function loadBloodPolarity() As DataTable
        Dim SRQuery As String = ""
        Dim clsAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim DT As DataTable
        DT = New DataTable
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            SRQuery += "SELECT BG_CODE, "
            SRQuery += "  BGC_NAME, "
            SRQuery += "  BGC_RHTYPE, "
            ' DECODE maps P to Positive, N to Negative and D to DU+. Any other code, including
            ' null, becomes a single space. The label column comes back named alias in lower case
            ' because the identifier is quoted.
            SRQuery += "  DECODE(BGC_RHTYPE,'P','Positive','N','Negative','D','DU+',' ') ""alias"" "
            SRQuery += "FROM BLOODGROUP "
            SRQuery += "WHERE BGC_STATUS='Y'"
            cmd.CommandText = SRQuery
            Using SR As OleDb.OleDbDataReader = cmd.ExecuteReader
                DT.Load(SR)
            End Using
            Return DT
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every rescreening row for one bag number in whatever order the database yields,
    ''' since no ORDER BY is given. An unknown bag gives an empty table.
    ''' </summary>
    Public Function GetReScreeningHistory(ByVal BGNO As String) As DataTable
        Dim SRQuery As String = ""
        Dim clsAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Dim DT As DataTable
        DT = New DataTable
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con


            SRQuery += "SELECT BLOODBANKRESCREENING.BBRS_BAGNO, "
            SRQuery += "  BLOODBANKRESCREENING.BBRS_SCREENDATE, "
            SRQuery += "  BLOODBANKRESCREENING.BBRS_ENTRYDATE, "
            SRQuery += "  BLOODBANKRESCREENING.BBRS_SCREENSTATUS, "
            SRQuery += "  BLOODBANKRESCREENING.BBRS_REMARKS "
            SRQuery += "FROM BLOODBANKRESCREENING "
            SRQuery += "WHERE BBRS_BAGNO=?"
            cmd.CommandText = SRQuery
            cmd.Parameters.AddWithValue("?", BGNO)
            Using SR As OleDb.OleDbDataReader = cmd.ExecuteReader
                DT.Load(SR)
            End Using
            Return DT
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts DONORLIST rows whose trimmed, upper-cased name and first address match the inputs and
    ''' whose date of birth falls on the given day. add2 narrows the match only when it is
    ''' non-blank.
    ''' </summary>
    Public Function GetPatientCount(ByVal name As String, ByVal dob As String, ByVal add1 As String, Optional ByVal add2 As String = "") As Integer
        Dim SRQuery As String = ""
        Dim dt As DataTable
        Dim icount As Integer
        Dim con As New OleDbConnection()
        Dim clsAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        dt = New DataTable
        Try

            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' LIKE gets no added wildcards, so it acts as an exact match unless the caller puts %
            ' or _ into name or address. dob must be text in dd/MM/yyyy form, e.g. "07/03/1990";
            ' both sides are reformatted to that pattern, so any time part of DND_DOB is ignored.
            SRQuery = "SELECT COUNT(dnc_name) FROM DONORLIST WHERE upper(trim(dnc_name)) like ? and upper(trim(DNC_ADD1)) like ? and to_char(DND_DOB,'dd/MM/yyyy')= to_char(to_date(?,'dd/MM/yyyy'),'dd/MM/yyyy')"
            ' Values are trimmed and upper-cased here to line up with upper(trim(...)) applied to
            ' the columns.
            cmd.Parameters.AddWithValue("?", name.ToString().Trim().ToUpper())
            cmd.Parameters.AddWithValue("?", add1.ToString().Trim().ToUpper())
            cmd.Parameters.AddWithValue("?", dob)
            ' The add2 clause and its value are appended after dob, so the fourth ? and the fourth
            ' bound value stay paired.
            If add2.ToString().Trim().Length > 0 Then
                SRQuery &= " and upper(trim(DNC_ADD2)) like ?"
                cmd.Parameters.AddWithValue("?", add2.ToString().Trim().ToUpper())
            End If

            cmd.CommandText = SRQuery

            ' COUNT always yields one row, so ExecuteScalar returns a number, which is zero when
            ' nothing matches.
            icount = CInt(cmd.ExecuteScalar)


            Return icount

        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing returned from an Integer function arrives at the caller as 0.
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active nurses sorted by name, optionally filtered by a case-insensitive substring of
    ''' the name. DISTINCT drops repeated serial-and-name pairs.
    ''' </summary>
    Public Function Bbank_NurseList(sfilter As String) As DataTable
        Dim SRQuery As String = ""
        Dim dt As DataTable
        Dim con As New OleDbConnection()
        Dim clsAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        dt = New DataTable


        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SRQuery = "select distinct NURSE.NR_SLNO, initcap(NURSE.NR_NAME) NR_NAME from NURSE Where NR_STATUS='Y'"
            If sfilter.Length > 0 Then
                ' The filter is wrapped in % on the database side and both sides are upper-cased,
                ' so "ann" matches "JOANNE".
                SRQuery &= "and upper(NR_NAME) like '%' || ? || '%' "
                cmd.Parameters.AddWithValue("?", sfilter.ToUpper)
            End If
            SRQuery &= " order by NR_NAME"
            cmd.CommandText = SRQuery
            Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rd)
            End Using

            Return dt
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the serial of the latest bulk sale: among rows sharing the greatest Bsd_Sdate, the
    ''' one that sorts highest by BSC_SLNO. There is no As clause, so the declared result type is
    ''' Object, holding the String from CStr.
    ''' </summary>
    Public Function GetLastBscSlno()
        Dim SRQuery As String = ""
        Dim dt As DataTable
        Dim con As New OleDbConnection()
        Dim clsAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        dt = New DataTable
        Dim bscslno As String = ""
        Try

            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SRQuery &= "SELECT BSC_SLNO "
            SRQuery &= "FROM "
            SRQuery &= "  (SELECT BSC_SLNO "
            SRQuery &= "  FROM BLOODBULKSALEMAST "
            SRQuery &= "  WHERE BLOODBULKSALEMAST.Bsd_Sdate = "
            SRQuery &= "    (SELECT MAX(BLOODBULKSALEMAST.Bsd_Sdate) FROM BLOODBULKSALEMAST "
            SRQuery &= "    ) "
            ' The sort sits in the inner query because ROWNUM is assigned before an ORDER BY at
            ' the same level. Filtering ROWNUM=1 outside therefore takes the first row of the
            ' already sorted set.
            SRQuery &= "  ORDER BY bsc_slno DESC "
            SRQuery &= "  ) "
            SRQuery &= "WHERE ROWNUM=1"
            cmd.CommandText = SRQuery
            bscslno = CStr(cmd.ExecuteScalar)

            Return bscslno
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns bulk-sale bag lines for one hospital, from FDate's day through today, newest sale
    ''' first. Each line carries supplier, technician, component and stock details.
    ''' </summary>
    Public Function GetBulkSaleDetails(ByVal FDate As DateTime, ByVal MhCode As String) As DataTable
        Dim SRQuery As String = ""
        Dim dt As DataTable
        Dim con As New OleDbConnection()
        Dim clsAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        dt = New DataTable

        Try

            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SRQuery = " SELECT BLOODBULKSALEMAST.BSC_LTCODE, "
            SRQuery &= "       BLOODBULKSALEMAST.BSC_REMARKS, "
            SRQuery &= "       BLOODBULKSALEMAST.BSC_SLNO, "
            SRQuery &= "       BLOODBULKSALEMAST.BSC_SUPPLIERCODE, "
            SRQuery &= "       LABTECHNICIAN.LTC_DESC, "
            SRQuery &= "       BLOODBANK_BAGSUPPLIER.MOBILENUM, "
            SRQuery &= "       BLOODBANK_BAGSUPPLIER.ADDRESS, "
            SRQuery &= "       BLOODBANK_BAGSUPPLIER.SUPPLIERNAME, "
            SRQuery &= "       BLOODBULKSALEMAST.BSD_SDATE, "
            SRQuery &= "       BLOODBULKSALEDETL.BSC_BAGNO BagNo, "
            SRQuery &= "       BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE ExpDate, "
            SRQuery &= "       BLOODCOMPONENTSTOCKDETAIL.BCSD_BLOODVOLUME Volume, "
            SRQuery &= "       BLOODCOMPONENTSTOCKDETAIL.BCSD_COMPONENT Type, "
            ' ExpDays is whole days from today to expiry. For example, an expiry on the 10th
            ' viewed on the 7th gives 3, and bags already past expiry give negative values.
            SRQuery &= "       TRUNC (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) - TRUNC (SYSDATE) "
            ' Saved=1 and Removed=0 are constants repeated on every row, not stored columns.
            SRQuery &= "       ExpDays,1 AS Saved,0 AS Removed, "
            SRQuery &= "       BLOODCOMPONENT.BCC_COMPONENTNAME, "
            SRQuery &= " bloodcomponentstockheader.BCSH_PROCESSDATE  processdt, "
            SRQuery &= " bloodcomponentstockdetail.BCSD_BLEEDDATE bleeddt,BLOODBULKSALEMAST.BM_NO,BLOODBULKSALEMAST.BMC_SLNO "
            SRQuery &= "  FROM BLOODBULKSALEMAST, "
            SRQuery &= "       LABTECHNICIAN, "
            SRQuery &= "       BLOODBANK_BAGSUPPLIER, "
            SRQuery &= "       BLOODBULKSALEDETL, "
            SRQuery &= "       BLOODCOMPONENTSTOCKDETAIL, "
            SRQuery &= "       BLOODCOMPONENT, "
            SRQuery &= " BLOODCOMPONENTSTOCKHEADER "
            ' The (+) marks are Oracle outer joins, so a sale still appears when its technician,
            ' supplier, component or processing header is missing. The sale detail and the stock
            ' detail rows must exist for a bag to be listed at all.
            SRQuery &= " WHERE BLOODBULKSALEMAST.BSC_LTCODE = LABTECHNICIAN.LT_CODE(+) "
            SRQuery &= "       AND BLOODBULKSALEMAST.BSC_SUPPLIERCODE = "
            SRQuery &= "              BLOODBANK_BAGSUPPLIER.SUPPLIERCODE(+) "
            SRQuery &= "       AND BLOODBULKSALEMAST.BSC_SLNO = BLOODBULKSALEDETL.BSC_SLNO "
            SRQuery &= "       AND BLOODBULKSALEDETL.BSC_BAGNO = "
            SRQuery &= "              BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO "
            SRQuery &= "       AND BLOODCOMPONENTSTOCKDETAIL.BCSD_COMPONENT = "
            SRQuery &= "              BLOODCOMPONENT.BC_CODE(+) "
            SRQuery &= " AND BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSCODE(+) = BLOODCOMPONENTSTOCKDETAIL.BCSD_HEADERCODE "
            SRQuery &= "       AND TRUNC (BLOODBULKSALEMAST.BSD_SDATE) >= "
            SRQuery &= "              TO_DATE (?, 'dd/MM/yyyy') "
            ' The date is bound as dd/MM/yyyy text from ClassDbFunctions.GetDateString and parsed
            ' back with TO_DATE, so the two format strings must stay the same. TRUNC on the column
            ' means only the day is compared.
            cmd.Parameters.AddWithValue("?", New ClassDbFunctions().GetDateString(FDate, "dd/MM/yyyy"))
            SRQuery &= "       AND TRUNC (BLOODBULKSALEMAST.BSD_SDATE) <= TRUNC (SYSDATE) "
            SRQuery &= "       AND BLOODBULKSALEMAST.MH_CODE = ? "
            ' Each value is added right after its clause is appended, so binding order tracks the
            ' ? marks even if clauses are reordered together with their AddWithValue calls.
            cmd.Parameters.AddWithValue("?", MhCode)
            SRQuery &= " order by BLOODBULKSALEMAST.BSD_SDATE desc "

            cmd.CommandText = SRQuery
            Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rd)
            End Using


        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
        ' The success path reaches here after Finally has disposed the command and connection. The
        ' DataTable was fully loaded before that and does not depend on them.
        Return dt
    End Function

    ''' <summary>
    ''' Returns True when the donor's BGC_NAME is set and False when it is null, which NVL turns
    ''' into '---'.
    ''' </summary>
    Public Function CheckIfBloodGroupUpdated(ByVal donorID) As Boolean
        Dim Status As String
        Dim SRQuery As String = ""
        Dim clsAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            SRQuery = " select NVL(BGC_NAME,'---') from donorlist where dnc_code=?"
            cmd.Parameters.AddWithValue("?", donorID)

            cmd.CommandText = SRQuery
            ' When no donor matches, ExecuteScalar returns Nothing and ToString throws. The catch
            ' then returns False, so an unknown donor also reads as not updated.
            Status = cmd.ExecuteScalar.ToString
            If Status = "---" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Makes the same check as CheckIfBloodGroupUpdated, but against the donor's BGC_RHTYPE column.
    ''' </summary>
    Public Function CheckIfRhUpdated(ByVal donorID) As Boolean
        Dim Status As String
        Dim SRQuery As String = ""
        Dim clsAppSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim con As New OleDbConnection()
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            SRQuery = " select NVL(BGC_RHTYPE,'---') from donorlist where dnc_code=?"
            cmd.Parameters.AddWithValue("?", donorID)

            cmd.CommandText = SRQuery
            Status = cmd.ExecuteScalar.ToString
            If Status = "---" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one blood request inside a single transaction, detail rows first and then the
    ''' header, both limited to the hospital in Session("HoCode"). It returns True after commit and
    ''' Nothing after a rollback. There is no declared type, so the result is Object.
    ''' </summary>
    Public Function DeleteBloodRequestion(ByVal reqno As String)
        Dim clsAppSettings As New AppSettings
        Dim con As New OleDbConnection()
        Dim cmd As New OleDbCommand()
        Dim trans As OleDbTransaction = Nothing
        Dim SRQuery As String = ""
        Dim clsbloodbank As SettingsDAL
        clsbloodbank = New SettingsDAL()
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()


            cmd.Connection = con
            trans = con.BeginTransaction()
            ' On a connection with an open transaction, OleDb runs a command only if it carries
            ' that transaction.
            cmd.Transaction = trans

            ' Both deletes share the transaction, so a failure in either one rolls back both, and
            ' the request is never left half deleted.
            SRQuery = "Delete BloodRequestDTL where BRD_BRcode=? and MH_CODE=?"
            cmd.Parameters.AddWithValue("?", reqno.ToString().Trim())
            ' The hospital code comes from the session, not from the caller. A missing session key
            ' throws here, which leads to the rollback.
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            cmd.CommandText = SRQuery
            cmd.ExecuteNonQuery()

            SRQuery = "Delete BloodRequestHDR where BR_CODE=? and MH_CODE=?"
            ' The same command is reused, so the detail delete's two values must be cleared before
            ' binding the header delete's values.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", reqno.ToString().Trim())
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            cmd.CommandText = SRQuery
            cmd.ExecuteNonQuery()
            trans.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            ' trans is still Nothing only when opening the connection or starting the transaction
            ' failed, and then there is nothing to roll back.
            If trans IsNot Nothing Then
                If trans IsNot Nothing Then trans.Rollback()
            End If
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the component lines of one request for one hospital, sorted by component name, with
    ''' pints and RBC type.
    ''' </summary>
    Public Function GetBloodRequestsDetl(ByVal RequestCode As String, ByVal MHCODE As String) As DataTable
        Dim SRQuery As String = ""
        Dim dt As DataTable
        Dim con As New OleDbConnection()
        Dim clsAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        dt = New DataTable

        Try

            con.ConnectionString = clsAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' For a blank code no SQL is built and the command text stays empty. ExecuteReader
            ' then throws, and the catch returns Nothing.
            If RequestCode.Trim().Length > 0 Then

                SRQuery = "SELECT BC.BC_CODE ComponentCode, "
                SRQuery &= "  rownum SLno, "
                ' Only component R001 gets its trimmed type name appended in parentheses. For
                ' example, component "X" with type " Y " becomes "X(Y)"; other components keep
                ' their plain name.
                SRQuery &= "  DECODE(BC.BC_CODE,'R001',BC.BCC_COMPONENTNAME "
                SRQuery &= "  ||'(' "
                SRQuery &= "  ||trim(T.BRT_TYPENAME) "
                SRQuery &= "  ||')',BC.BCC_COMPONENTNAME) ComponentName,  BRT_TypeCode,"
                ' The outer join on BloodRBCTypes keeps lines that have no type. TypeCode then
                ' shows 'NA', while BRT_TypeCode stays null.
                SRQuery &= "  trim(NVL(T.BRT_TYPECODE,'NA')) TypeCode , "
                SRQuery &= "  initcap(BRT_TypeName) TypeName, "
                SRQuery &= "  RC.BRD_PINTS Pints"
                SRQuery &= "  FROM bloodcomponent BC, "
                SRQuery &= "  BloodRequestDTL RC, "
                SRQuery &= "  BloodRBCTypes T "
                SRQuery &= "  WHERE BC.BC_CODE     =RC.BRD_COMPONENT "
                SRQuery &= " AND T.BRT_TYPECODE(+)=RC.BRD_TYPE "
                ' The request code and hospital code are both trimmed before binding, so stray
                ' spaces from the caller do not break the match.
                SRQuery &= " AND RC.BRD_BRCODE    =?"
                cmd.Parameters.AddWithValue("?", RequestCode.Trim())
                SRQuery &= " AND RC.MH_CODE    =?"
                cmd.Parameters.AddWithValue("?", MHCODE.Trim())
                SRQuery &= " order by  BC.BCC_COMPONENTNAME "
            End If
            cmd.CommandText = SRQuery
            Using rd As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rd)
            End Using


        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
        Return dt
    End Function

End Class
