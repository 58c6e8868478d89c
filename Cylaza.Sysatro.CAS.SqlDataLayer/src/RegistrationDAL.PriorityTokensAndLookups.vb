' Reads registration lookup data and appointment-token data from an Oracle database through OLE
' DB, returning either a scalar or a DataTable. Each method opens its own connection from
' AppSettings.GetConnectionString and builds its SQL by concatenation, doubling single quotes in
' every string argument. It runs the query, loads the reader into a table, and disposes the
' command and connection in Finally. No state carries between calls other than the sClinicalUser
' value that two methods assign, so the methods can be called in any order. On failure most
' methods log through AppSettings.SaveTextToFile and throw a wrapping exception, while
' BookedTokenDetailsForPriority logs and returns Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns the token number from which advance booking starts for one doctor, clinic code and
    ''' mh code, as stored in Docsession.Ssn_Advstart.
    ''' </summary>
    Public Function GetPriorityTokenStartNo(ByVal doCode As String, ByVal csCode As String, ByVal mhCode As String) As Integer
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings()
        Dim sSql As String = ""
        Dim iStartNo As Integer

        Try
            ocn.ConnectionString = appSetting.GetConnectionString
            ocn.Open()
            ocm.Connection = ocn
            ' Nvl turns a null Ssn_Advstart into 0. If no Docsession row matches, ExecuteScalar
            ' returns Nothing and CInt(Nothing) is also 0, so callers cannot tell "no session"
            ' from "start at 0".
            sSql = "SELECT Nvl(Ssn_Advstart,0) Ssn_Advstart "
            sSql += "FROM Docsession "
            ' Each argument has its single quotes doubled, so a code such as O'B becomes O''B and
            ' stays inside the SQL literal.
            sSql += "WHERE Cs_Code ='" & Replace(csCode, "'", "''") & "' "
            sSql += "AND Do_Code   ='" & Replace(doCode, "'", "''") & "' "
            sSql += "AND Ssc_Mhcode='" & Replace(mhCode, "'", "''") & "'"

            ocm.CommandText = sSql
            ' When several Docsession rows match, ExecuteScalar keeps only the first column of the
            ' first row, so the result depends on row order.
            iStartNo = CInt(ocm.ExecuteScalar())
            ocn.Close()
            Return iStartNo
        Catch ex As Exception
            ' The log text includes HttpContext.Current.Request.RawUrl, so this path expects to
            ' run inside an HTTP request.
            appSetting.SaveTextToFile("Method : " & _
                     System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                     System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                     System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)

            ' The original exception is kept as InnerException, and callers see only the fixed
            ' message "Failed ".
            Throw New Exception("Failed ", ex)
        Finally
            ' Finally disposes both objects on every path, which also closes the connection when
            ' the Close in Try was skipped by an exception.
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists tokens already taken below the advance-start number on one day, merging visit tokens
    ''' (Btype 'Vst') with advance-booking tokens (Btype 'Adv'). The constant columns Booked = 'B'
    ''' and P = 'O' give both halves the same shape for the UNION ALL.
    ''' </summary>
    Public Function BookedTokenDetailsForPriority(ByVal doCode As String, ByVal csCode As String, ByVal mhCode As String, ByVal dDate As Date) As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings
        Dim sSql As String = ""
        Dim sAppDateFrom As String = ""
        Dim sAppDateTo As String = ""
        Dim dt As New DataTable

        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            sClinicalUser = appSetting.GetClinicalUser
            ocm.Connection = ocn
            sSql = "SELECT Vsn_Token, "
            sSql += "  'B' Booked, "
            sSql += "  'O' P, "
            sSql += "  'Vst' Btype "
            sSql += "FROM Visitdetl "
            ' The date is formatted with InvariantCulture because "/" in a .NET format string is
            ' the culture's date separator. Keeping a literal slash makes the text match the
            ' 'dd/MM/yyyy' mask that To_Date expects.
            sSql += "WHERE Vsd_Date = To_Date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSql += "AND Cs_Code           ='" & Replace(csCode, "'", "''") & "' "
            sSql += "AND Do_Code           ='" & Replace(doCode, "'", "''") & "' "
            sSql += "AND Mh_Code           ='" & Replace(mhCode, "'", "''") & "' "
            ' Cancelled visits are left out, and a null Vsc_Cancel counts as not cancelled.
            sSql += "AND NVL(Visitdetl.Vsc_Cancel,'N') = 'N' "
            ' Only tokens below Ssn_Advstart are listed. With Ssn_Advstart = 20, visit tokens 5
            ' and 25 would return only 5. If no Docsession row matches, the subquery yields null
            ' and this half returns no rows.
            sSql += "AND Vsn_Token         < "
            sSql += "  (SELECT Ssn_Advstart "
            sSql += "  FROM Docsession "
            sSql += "  WHERE Cs_Code ='" & Replace(csCode, "'", "''") & "' "
            sSql += "  AND Do_Code   ='" & Replace(doCode, "'", "''") & "' "
            sSql += "  AND Ssc_Mhcode='" & Replace(mhCode, "'", "''") & "' "
            sSql += "  ) "
            ' UNION ALL keeps duplicates, so a token that appears in both Visitdetl and
            ' Advbookblck comes back twice, once per Btype.
            sSql += "UNION ALL "
            sSql += "SELECT Don_Token, "
            sSql += "  'B' Booked, "
            sSql += "  'O' P, "
            sSql += "  'Adv' Btype "
            sSql += "FROM Advbookblck "
            ' Ptd_Date may carry a time, so the range runs from midnight to 23:59:59 of the same
            ' day. Vsd_Date above is instead compared for equality with midnight.
            sSql += "WHERE Ptd_Date            between To_Date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sSql += "AND To_Date('" & dDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sSql += "AND Cs_Code                      ='" & Replace(csCode, "'", "''") & "' "
            sSql += "AND Do_Code                      ='" & Replace(doCode, "'", "''") & "' "
            sSql += "AND Mh_Code                      ='" & Replace(mhCode, "'", "''") & "' "
            ' Advance bookings are excluded when either Ptc_Mark or Adc_Cancel is set to anything
            ' other than 'N', with null read as 'N'.
            sSql += "AND NVL(Advbookblck.Ptc_Mark,'N')='N' "
            sSql += "AND NVL(Advbookblck.Adc_Cancel,'N') = 'N' "
            sSql += "AND Don_Token                    < "
            sSql += "  (SELECT Ssn_Advstart "
            sSql += "  FROM Docsession "
            sSql += "  WHERE Cs_Code ='" & Replace(csCode, "'", "''") & "' "
            sSql += "  AND Do_Code   ='" & Replace(doCode, "'", "''") & "' "
            sSql += "  AND Ssc_Mhcode='" & Replace(mhCode, "'", "''") & "' "
            sSql += "  )"
            ocm.CommandText = sSql

            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dt.Load(dtrd)
            End Using

            ocn.Close()
            Return dt
        Catch ex As Exception
            ' Unlike the other methods here, this one does not rethrow. After logging it returns
            ' Nothing, so callers must check for Nothing as well as for an empty table.
            appSetting.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                    System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Return Nothing
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Tpc_Receiverid rows of Tpamaster for one Tp_Code. The table is empty when the
    ''' code is unknown.
    ''' </summary>
    Public Function Validation_Tpadetails(ByVal tpCode As String) As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings
        Dim sSql As String = ""
        Dim ListObj As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            sSql = "Select Tpc_Receiverid "
            sSql += " From Tpamaster "
            sSql += " Where Tp_Code = '" & Replace(tpCode, "'", "''") & "'"

            ocm.CommandText = sSql
            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dt.Load(dtrd)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " _
                   & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                   System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Throw New Exception("Failed ", ex)
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the Opcreditlimit rows for one patient number, cu code and mh code.
    ''' </summary>
    Public Function OPCreditLimitDetails(ptNo As String, cuCode As String, mhCode As String) As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings
        Dim sSql As String = ""
        Dim ListObj As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            sSql = "Select * From Opcreditlimit Where Pt_No = '" & Replace(ptNo, "'", "''") & "' And Cu_Code = '" & Replace(cuCode, "'", "''") & "'"
            ' Rows are sorted on the To_Date column in descending order, so row 0 is the limit
            ' with the latest To_Date.
            sSql &= " And Opc_Mhcode = '" & Replace(mhCode, "'", "''") & "' Order By To_Date Desc"
            ocm.CommandText = sSql
            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dt.Load(dtrd)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " _
                   & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                   System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Throw New Exception("Failed ", ex)
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the back-days limit and its edit mode for the hospital stored under the "HoCode"
    ''' session key.
    ''' </summary>
    Public Function GetBackdayEditing() As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            ' Nvl supplies 365 days and mode 'D' when the columns are null. The value comes from
            ' HttpContext.Current.Session, so this works only while a session is available.
            sSql = "Select Nvl(Opn_Backdays,365) Opn_Backdays,Nvl(Opc_Backdayseditmode,'D') Opc_Backdayseditmode From VW_OPPARAM where MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"
            ocm.CommandText = sSql
            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dt.Load(dtrd)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " _
                   & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                   System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                   System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Throw New Exception("Failed ", ex)
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the visit headers and visit-detail rows linked to one booking serial number, joining
    ''' Visitdetl to Visitmast on Vsc_Slno.
    ''' </summary>
    Public Function GetAppointmentDetails(ByVal bkSlno As Int32) As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings()
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            ' The integer booking number is written inside quotes, which leaves the comparison
            ' with Bk_Slno to Oracle's implicit conversion. Rows come newest serial first, so row
            ' 0 is the latest visit.
            sSql = "Select Visitmast.Vsc_Slno,Visitmast.Vsc_Slnouniq,Visitmast.Rpc_Slno,Visitmast.Vsc_Cancel,Visitdetl.Do_Code,Visitdetl.VSC_FEES From Visitdetl,Visitmast Where Visitdetl.Vsc_Slno = Visitmast.Vsc_Slno And Visitdetl.Bk_Slno = '" & bkSlno & "' Order By Visitdetl.Vsc_Slno Desc"
            ocm.CommandText = sSql
            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dt.Load(dtrd)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                    System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Throw New Exception("Failed ", ex)
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Maps an international nationality code to the local Nc_Code and nation name.
    ''' </summary>
    Public Function GetNationalityDetailsForEIDA(ByVal sNation As String) As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings()
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            ' The argument is trimmed before matching. A Nothing argument throws at Trim inside
            ' the Try, so it is logged and rethrown like a database error.
            sSql = "Select Nc_Code,Ncc_Nation From Nationality Where Ncc_Intnlcode = '" & Replace(sNation.Trim(), "'", "''") & "'"
            ocm.CommandText = sSql
            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dt.Load(dtrd)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                    System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Throw New Exception("Failed ", ex)
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active MLC types (MLC_STATUS = 'Y'), optionally narrowed by a case-insensitive
    ''' substring of the description, sorted by description.
    ''' </summary>
    Public Function GetMlctype(ByVal filter As String) As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings
        Dim dbf As New ClassDbFunctions()
        Dim sSql As String = ""
        Dim dtblResults As New DataTable
        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            sSql = "SELECT ML_CODE,MLC_DESC FROM MLCTYPE  "
            sSql += "WHERE MLCTYPE.MLC_STATUS = 'Y' "
            ' The emptiness test uses the trimmed filter, but the pattern uses the untrimmed text.
            ' Leading and trailing spaces are therefore part of the match, and % or _ typed by the
            ' user act as LIKE wildcards.
            If filter.Trim.Length > 0 Then
                sSql += " AND Upper(MLCTYPE.MLC_DESC) like'%" + Replace(filter.ToUpper(), "'", "''") + "%'"
            End If
            sSql += "ORDER BY MLCTYPE.MLC_DESC"
            ocm.CommandText = sSql
            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dtblResults.Load(dtrd)
            End Using
            ocn.Close()
            Return dtblResults
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & _
                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                 System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                 System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Throw New Exception("Failed ", ex)
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the active relations that Salutrelationmapping allows for one salutation code,
    ''' optionally narrowed by a substring of the description.
    ''' </summary>
    Public Function GetRelations(ByVal filter As String, ByVal saCode As String) As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings
        Dim dbf As New ClassDbFunctions()
        Dim sSql As String = ""
        Dim dtblResults As New DataTable
        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            sSql = "Select Re_Code,Rec_Desc From Relation Where Re_Code In ("
            sSql &= "Select Re_Code From Salutrelationmapping Where Sa_Code = '" & Replace(saCode, "'", "''") & "')"

            If filter.Trim.Length > 0 Then
                sSql &= " And Upper(Relation.rec_Desc) like'%" + Replace(filter.ToUpper(), "'", "''") + "%'"
            End If

            ' Nvl(Rec_Status,'N') makes a null status count as inactive, so only rows explicitly
            ' marked 'Y' are returned.
            sSql &= "And Nvl(Rec_Status,'N') = 'Y' "
            sSql &= "Order By Rec_Desc"

            ocm.CommandText = sSql
            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dtblResults.Load(dtrd)
            End Using
            ocn.Close()
            Return dtblResults
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & _
                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                 System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                 System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Throw New Exception("Failed ", ex)
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns regions with their taluk, district and state. The filter is applied to the
    ''' description when sMode is "R" and to the pin code when it is "P". Any other mode ignores the
    ''' filter.
    ''' </summary>
    Public Function GetRegionDetails(filter As String, Optional sMode As String = "", Optional nRows As Integer = 0) As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings
        Dim dbf As New ClassDbFunctions()
        Dim sSql As String = ""
        Dim dtblResults As New DataTable
        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            sSql = "Select Rg_Code,Rgc_Desc,Region.Rgc_Pin,Taluk.Tk_Code,Taluk.Tkc_Desc, "
            sSql &= "District.Dt_Code,District.Dt_Desc,State.St_Code,State.St_Desc "
            sSql &= "From Region,Taluk,District,State "
            ' The (+) outer joins keep a region even when its taluk, district or state is missing,
            ' and the absent columns come back as null.
            sSql &= "Where Region.Tk_Code = Taluk.Tk_Code(+) "
            sSql &= "And Taluk.Dt_Code = District.Dt_Code(+) "
            sSql &= "And District.St_Code = State.St_Code(+) "

            ' The filter applies only with mode "R" or "P", so a non-empty filter with the default
            ' empty mode returns every active region.
            If filter.Trim.Length > 0 And sMode = "R" Then
                sSql &= "And Upper(Region.Rgc_Desc) Like '%" + Replace(filter.ToUpper(), "'", "''") + "%' "
            ElseIf filter.Trim.Length > 0 And sMode = "P" Then
                sSql &= "And Upper(Region.Rgc_Pin) Like '%" + Replace(filter.ToUpper(), "'", "''") + "%' "
            End If

            sSql &= "And Nvl(Region.Rgc_Status,'N') = 'Y' "
            ' Because the status tests on the outer-joined tables carry (+), they act as join
            ' conditions rather than row filters. An inactive district nulls its columns instead
            ' of removing the region.
            sSql &= "And District.Dtc_Status(+) = 'Y' "
            sSql &= "And Taluk.Tkc_Status(+) = 'Y' "
            sSql &= "And State.Stc_Status(+) = 'Y' "

            sSql &= " Order By Rgc_Desc"
            ' The row limit wraps the already ordered query, so Rownum keeps the first nRows by
            ' Rgc_Desc. For example, nRows = 10 returns the ten alphabetically first regions, and
            ' 0 or a negative value returns all of them.
            If nRows > 0 Then
                sSql = "select * from (" & sSql & ") where Rownum <= " & nRows
            End If

            ocm.CommandText = sSql
            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dtblResults.Load(dtrd)
            End Using
            ocn.Close()
            Return dtblResults
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & _
                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                 System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                 System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Throw New Exception("Failed ", ex)
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active districts with their state and the nationality linked to that state,
    ''' optionally filtered by district name and capped at nRows rows.
    ''' </summary>
    Public Function GetDistrict(filter As String, Optional nRows As Integer = 0) As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings
        Dim dbf As New ClassDbFunctions()
        Dim sSql As String = ""
        Dim dtblResults As New DataTable
        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            ocm.Connection = ocn
            sSql = "Select District.Dt_Code,District.Dt_Desc,State.St_Code,State.St_Desc,NATIONALITY.NC_CODE, NATIONALITY.NCC_NATION "
            sSql &= "From District,State,NATIONALITY "
            ' District to State to Nationality are outer joins, so a district with no state, or a
            ' state with no nationality, still appears with null columns.
            sSql &= "Where District.St_Code = State.St_Code(+) "

            sSql &= "AND State.NC_CODE           = NATIONALITY.NC_CODE(+)"

            sSql &= "And Nvl(District.Dtc_Status,'N') = 'Y' "
            ' State.Stc_Status(+) is part of the outer join, so an inactive state blanks the state
            ' columns but keeps the district row.
            sSql &= "And State.Stc_Status(+) = 'Y' "

            If filter.Trim.Length > 0 Then
                sSql &= "And Upper(District.Dt_Desc) Like'%" + Replace(filter.ToUpper(), "'", "''") + "%' "
            End If

            sSql &= " Order By District.Dt_Desc"
            ' As in GetRegionDetails, Rownum is applied outside the ORDER BY so the cap keeps the
            ' first nRows by Dt_Desc.
            If nRows > 0 Then
                sSql = "select * from (" & sSql & ") where Rownum <= " & nRows
            End If

            ocm.CommandText = sSql
            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dtblResults.Load(dtrd)
            End Using
            ocn.Close()
            Return dtblResults
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & _
                 System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                 System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                 System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Throw New Exception("Failed ", ex)
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active occupations with code, description and alias, optionally narrowed by a
    ''' case-insensitive substring of the description. The empty default returns them all.
    ''' </summary>
    Public Function GetOccupation(Optional ByVal sFilter As String = "") As DataTable
        Dim ocn As New OleDb.OleDbConnection()
        Dim ocm As New OleDb.OleDbCommand()
        Dim appSetting As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            ocn.ConnectionString = appSetting.GetConnectionString()
            ocn.Open()
            sClinicalUser = appSetting.GetClinicalUser
            ocm.Connection = ocn
            sSql = " SELECT OC_CODE,OCC_DESC,OCC_ALIAS"
            sSql &= "            FROM OCCUPATION  "
            sSql &= "WHERE NVL(OCC_STATUS,'N')='Y' "
            If sFilter.Trim.Length > 0 Then
                ' Unlike the other filters in this class, this one is trimmed before it is used in
                ' the pattern, so " clerk " searches for %CLERK%.
                sSql &= " and upper(OCC_DESC) like '%" + sFilter.Trim.ToUpper.Replace("'", "''") + "%'  "
            End If
            sSql &= " order by OCC_DESC ASC  "

            ocm.CommandText = sSql
            Using dtrd As OleDbDataReader = ocm.ExecuteReader()
                dt.Load(dtrd)
            End Using
            ocn.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                    System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                    System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            Throw New Exception("Failed ", ex)
        Finally
            ocm.Dispose()
            ocn.Dispose()
        End Try
    End Function
End Class
