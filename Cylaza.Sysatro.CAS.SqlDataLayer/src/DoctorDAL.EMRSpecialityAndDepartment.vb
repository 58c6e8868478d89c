' Provides data access for a partial DoctorDAL class: department, speciality, doctor and
' house-surgeon lookups, mapping of external unique ids to internal codes, and saving or deleting
' a head doctor with assistant doctors under a speciality. Each method opens its own OleDb
' connection from AppSettings.GetConnectionString, builds SQL with positional "?" markers, and
' disposes the command and connection in Finally. OleDb binds parameters by position, so the order
' of AddWithValue calls must match the order of "?" in the final SQL text. Several queries read
' session values from HttpContext, so they need a live web request. Every method except
' CheckCasualtyDoctor logs a failure through SaveTextToFile and returns Nothing, "" or False.
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class DoctorDAL

    ''' <summary>
    ''' Returns active departments with code and description, sorted by description. With Favourite
    ''' "Y", non-DSOFT, non-SUPERVISOR users see only departments reached through doctors linked to
    ''' them. sfilter is a case-insensitive prefix match: "car" becomes the parameter "CAR%".
    ''' </summary>
    Public Function EMR_GetDepartment(Optional ByVal sfilter As String = "", Optional ByVal Favourite As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim sSql As String = ""
        Dim oDt As New DataTable()
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "Select A.DP_CODE, A.DPC_DESC from DEPARTMENT A where A.DPC_STATUS='Y' "
            
            If Favourite = "Y" Then
                ' The empty branch is intentional: these two user names skip the favourite
                ' restriction and see every active department.
                If HttpContext.Current.Session("USERNAME") = "DSOFT" Or HttpContext.Current.Session("USERNAME") = "SUPERVISOR" Then

                Else
                    ' The subquery joins USERDRLINK, doctor and SPECIALITY. It keeps department
                    ' codes for doctors linked to the current USERCODE under the current HOCODE
                    ' session value.
                    sSql = sSql + " and dp_code in (select dp_code from USERDRLINK,doctor,SPECIALITY where "
                    sSql = sSql + "  doctor.SP_CODE = SPECIALITY.sp_code And doctor.DO_CODE = USERDRLINK.DO_CODE"
                    sSql = sSql + " AND USERDRLINK.UD_MHCODE  =?"
                    ' Appending "" turns a missing session value (Nothing) into an empty string,
                    ' so the parameter is never Nothing.
                    oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE") & "")
                    sSql = sSql + " AND USERDRLINK.US_CODE=?)"
                    oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("USERCODE") & "")
                End If
            End If

            ' sfilter must not be Nothing. A Nothing argument raises an exception here, and the
            ' Catch turns it into a Nothing result.
            If sfilter.Length > 0 Then
                ' This parameter is added after the two favourite parameters because its "?" comes
                ' after theirs in the text.
                sSql = sSql + "       and   upper(A.DPC_DESC) like ? order by  A.DPC_DESC "
                oCmd.Parameters.AddWithValue("?", sfilter.ToUpper & "%")
            Else
                sSql = sSql + " order by  A.DPC_DESC "
            End If

            oCmd.CommandText = sSql

            Using dr = oCmd.ExecuteReader
                oDt.Load(dr)
            End Using

            Return oDt
        Catch ex As Exception
            ' log the error
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
            MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing rather than an empty table on any failure, so they must
            ' check for it before use.
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when a doctor row with this code exists and its doc_ermanager value is
    ''' 'Y'. A null column reads as 'N' through nvl, and an unknown code gives False. Unlike the
    ''' other methods, failures are logged and then rethrown wrapped in a new exception.
    ''' </summary>
    Public Function CheckCasualtyDoctor(ByVal DoCode As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim Config As New List(Of UserGroupDto)
        Dim oDt As New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sSql = "SELECT nvl(doc_ermanager,'N') as DocErManage from doctor where do_code=?"
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", DoCode & "")

            Using odr = oCmd.ExecuteReader()
                oDt.Load(odr)
            End Using

            If oDt.Rows.Count > 0 Then
                ' Only the first row is checked. The comparison is against the exact string "Y",
                ' so "y" gives False.
                If oDt.Rows(0)("DocErManage") = "Y" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
   MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to get Doctor list.", ex)
        Finally
            oConn.Close()
            oCmd.Dispose()
            oConn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns a table holding the DO_CODE column of the USERS row for the given user code. The
    ''' table has zero rows when no user matches, and the method returns Nothing on error.
    ''' </summary>
    Public Function GetUserDefaultDoctor(ByVal UserCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oDt As New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "SELECT DO_CODE FROM USERS WHERE US_CODE=?"

            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", UserCode & "")

            Using odr = oCmd.ExecuteReader()
                oDt.Load(odr)
            End Using

            Return oDt
        Catch ex As Exception
            ' log the error
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
            MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Maps an external API unique id to the internal DO_CODE through ExecuteScalar, which reads
    ''' the first column of the first row. When no row matches, ExecuteScalar gives Nothing, and
    ''' appending "" makes the result "". Errors also return "", so callers cannot tell a failure
    ''' from a missing match.
    ''' </summary>
    Public Function GetDoctorCodeFromUniqueId(ByVal DocUniqueId As String) As String
        Dim objAppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim sDoCode As String = ""
        Dim sSql As String = ""
        Dim sHCode As String = ""
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " Select DO_CODE from Doctor where DOC_APIUNIQID=? "
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", DocUniqueId & "")
            sDoCode = oCmd.ExecuteScalar & ""
            Return sDoCode
        Catch ex As Exception
            ' log the error
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
   MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Works the same way as GetDoctorCodeFromUniqueId, but maps a session unique id to CS_CODE in
    ''' cSession. A missing match or an error both return "".
    ''' </summary>
    Public Function GetDoctorSessionFromUniqueId(ByVal SessionUniqueId As String) As String
        Dim objAppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim sSessionCode As String = ""
        Dim sSql As String = ""
        Dim sHCode As String = ""
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " Select CS_CODE from cSession where CSC_APIUNIQID=? "
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", SessionUniqueId & "")
            sSessionCode = oCmd.ExecuteScalar & ""
            Return sSessionCode
        Catch ex As Exception
            ' log the error
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
   MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active specialities of one department, sorted by description, with an optional
    ''' case-insensitive prefix filter on SPC_DESC. The department parameter is added first because
    ''' its "?" comes before the optional filter marker.
    ''' </summary>
    Public Function EMR_GetSpeciality(ByVal DPCODE As String, Optional ByVal sfilter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim sSql As String = ""
        Dim oDt As New DataTable()
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "Select A.SP_CODE, A.SPC_DESC from SPECIALITY A where A.SPC_STATUS='Y' AND A.DP_CODE=? "
            oCmd.Parameters.AddWithValue("?", DPCODE & "")

            If sfilter.Length > 0 Then
                sSql = sSql + "       and   upper(A.SPC_DESC) like ? order by  A.SPC_DESC "
                oCmd.Parameters.AddWithValue("?", sfilter.ToUpper & "%")
            Else
                sSql = sSql + " order by  A.SPC_DESC "
            End If

            oCmd.CommandText = sSql

            Using dr = oCmd.ExecuteReader
                oDt.Load(dr)
            End Using

            Return oDt
        Catch ex As Exception
            ' log the error
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
            MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns active doctors of one speciality, with each contact field taken from DOCTOR and
    ''' falling back to the SPECDOCMST row through NVL. It adds the doctor's own name when a
    ''' matching master row exists, plus the assistant code and rank from SPECDOCDET. The scalar
    ''' subqueries expect at most one matching row per doctor; more than one raises an error and the
    ''' method returns Nothing.
    ''' </summary>
    Public Function EMR_GetDepartmentHead(ByVal SPCODE As String, Optional ByVal sfilter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim sSql As String = ""
        Dim oDt As New DataTable()
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "Select A.DO_CODE,A.DOC_NAME,NVL(A.DOC_MOBILE,B.PH_NO) DOC_MOBILE,NVL(A.DOC_EMAIL,B.EMAIL) DOC_EMAIL,A.DOC_QUAL,NVL(A.DOC_REGNO,B.DOC_REGNO) DOC_REGNO,"
            sSql = sSql + "   (SELECT doc_name FROM SPECDOCMST,doctor WHERE SPECDOCMST.do_code=doctor.do_code and  SPECDOCMST.do_code=A.do_code and nvl(SDC_MHCODE,?)=?) MainDoCName, "
            ' The same HoCode value fills both markers of nvl(SDC_MHCODE,?)=?. For HoCode "H1", a
            ' row with SDC_MHCODE null becomes "H1"="H1" and matches, and a row with "H2" does
            ' not.
            oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            sSql = sSql + "   (select Do_code from SPECDOCDET where do_code=A.do_code) AsstDoCode, "
            sSql = sSql + "   (select SDC_RANK from SPECDOCDET where do_code=A.do_code) DocRank "
            sSql = sSql + " from DOCTOR A,SPECDOCMST B where A.DOC_STATUS='Y' "
            sSql = sSql + "  AND A.SP_CODE=? "
            ' SPCODE is bound after the two HoCode values because its "?" follows the select-list
            ' subquery in the text.
            oCmd.Parameters.AddWithValue("?", SPCODE & "")
            ' The Oracle (+) outer join keeps doctors with no SPECDOCMST row. Their B columns are
            ' then null, so NVL returns the DOCTOR values alone.
            sSql = sSql + " AND A.DO_CODE = B.DO_CODE(+) "

            If sfilter.Length > 0 Then
                sSql = sSql + "       and   upper(A.DOC_NAME) like ? order by  A.DOC_NAME "
                oCmd.Parameters.AddWithValue("?", sfilter.ToUpper & "%")
            Else
                sSql = sSql + " order by  A.DOC_NAME "
            End If

            oCmd.CommandText = sSql

            Using dr = oCmd.ExecuteReader
                oDt.Load(dr)
            End Using

            Return oDt
        Catch ex As Exception
            ' log the error
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
   MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Inserts one SPECDOCMST row for the head doctor and one SPECDOCDET row per assistant, all
    ''' sharing a newly computed serial number, inside one transaction. Returns True after commit,
    ''' or False after rollback and logging.
    ''' </summary>
    Public Function SaveDoctorUnderSpeciality(ByVal _doctheaddto As DoctorDto, ByVal _docsubdto As List(Of DoctorDto)) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim oTrans As OleDbTransaction

        Dim sSql As String = ""
        Dim SdnSlno As String = ""
        Dim sDtcDesc As String = ""
        Dim oDt As New DataTable

        Dim oDbfunctions As New ClassDbFunctions

        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = objAppSettings.GetClinicalUser()

            oTrans = oConn.BeginTransaction()
            oCmd.Transaction = oTrans

            ' The doctor-type description of the head doctor is read here and copied into the
            ' master row's DTC_DESC column.
            sSql = "Select DOCTYPE.DTC_DESC From DOCTYPE,DOCTOR Where DOCTOR.DT_CODE=DOCTYPE.DT_CODE AND DOCTOR.DO_CODE=? "
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", _doctheaddto.DoCode & "")
            sDtcDesc = CStr(oCmd.ExecuteScalar)

            ' The next serial is the current maximum plus one, and nvl makes an empty table start
            ' at 1. For example, a maximum of 41 gives 42.
            sSql = "Select nvl(max(SDN_SLNO),0) SDNSLNO from SPECDOCMST "
            oCmd.CommandText = sSql
            ' Clearing is required: the DoCode parameter from the previous query would otherwise
            ' stay bound to a statement that has no markers.
            oCmd.Parameters.Clear()
            SdnSlno = CStr(oCmd.ExecuteScalar + 1)

            sSql = "INSERT INTO SPECDOCMST(SDN_SLNO,DO_CODE,DP_CODE,DOC_QUAL,SP_CODE,PH_NO,EMAIL,DOC_REGNO,DTC_DESC,SDC_MHCODE) VALUES ( "
            sSql = sSql + "?,?,?,?,?,"
            sSql = sSql + "?,?,?,"
            sSql = sSql + "?,?)"

            ' The ten parameters below follow the column order of the INSERT exactly, from
            ' SDN_SLNO to SDC_MHCODE.
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", SdnSlno)
            oCmd.Parameters.AddWithValue("?", _doctheaddto.DoCode & "")
            oCmd.Parameters.AddWithValue("?", Trim(_doctheaddto.DepartmentCode))
            oCmd.Parameters.AddWithValue("?", Trim(_doctheaddto.DocQualification))
            oCmd.Parameters.AddWithValue("?", Trim(_doctheaddto.SpCode))
            oCmd.Parameters.AddWithValue("?", Trim(_doctheaddto.DocPhone))
            oCmd.Parameters.AddWithValue("?", Trim(_doctheaddto.DocEmail))
            oCmd.Parameters.AddWithValue("?", Trim(_doctheaddto.DocRegNo))
            oCmd.Parameters.AddWithValue("?", sDtcDesc & "")
            oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
            oCmd.ExecuteNonQuery()

            ' Every detail row reuses SdnSlno, which links it to the master row inserted above. An
            ' empty list inserts only the master row.
            For Each rw In _docsubdto
                sSql = "INSERT INTO SPECDOCDET(SDN_SLNO,DO_CODE,DP_CODE,DOC_QUAL,SP_CODE,SDC_MHCODE,SDC_RANK) VALUES ( "
                sSql = sSql + "?,?,?,?,?,"
                sSql = sSql + "?,?)"
                oCmd.CommandText = sSql
                ' Clearing at the top of each pass removes the master insert's ten parameters on
                ' the first pass and the previous row's seven afterwards.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", SdnSlno)
                oCmd.Parameters.AddWithValue("?", rw.DoCode & "")
                oCmd.Parameters.AddWithValue("?", Trim(rw.DepartmentCode))
                oCmd.Parameters.AddWithValue("?", Trim(rw.DocQualification))
                oCmd.Parameters.AddWithValue("?", Trim(rw.SpCode))
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode") & "")
                oCmd.Parameters.AddWithValue("?", Trim(rw.DocRank))
                oCmd.ExecuteNonQuery()
            Next

            ' Commit runs only after every insert succeeds. An exception at any earlier step skips
            ' it and reaches the rollback in Catch.
            oTrans.Commit()
            oConn.Close()

            Return True
        Catch ex As Exception
            ' oTrans is still Nothing when the failure happens before BeginTransaction, for
            ' example when opening the connection fails. In that case there is nothing to roll
            ' back.
            If oTrans IsNot Nothing Then
                If oTrans IsNot Nothing Then oTrans.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
   MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes, in one transaction, every SPECDOCDET row for the head's department and speciality,
    ''' then the head doctor's SPECDOCMST row for the same department and speciality. Returns True
    ''' after commit, or False after rollback and logging.
    ''' </summary>
    Public Function DeleteDoctorUnderSpeciality(ByVal _doctheaddto As DoctorDto, ByVal _docsubdto As List(Of DoctorDto)) As Boolean
        Dim objAppSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim oTrans As OleDbTransaction

        Dim sSql As String = ""
        Dim SdnSlno As String = ""
        Dim sDtcDesc As String = ""
        Dim oDt As New DataTable

        Dim oDbfunctions As New ClassDbFunctions

        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = objAppSettings.GetClinicalUser()

            oTrans = oConn.BeginTransaction()
            oCmd.Transaction = oTrans

            ' This delete matches only on department and speciality, so it removes all detail rows
            ' under that pair whatever their serial number or doctor.
            sSql = "DELETE From SPECDOCDET Where DP_CODE=? AND  SP_CODE=?"
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("?", Trim(_doctheaddto.DepartmentCode))
            oCmd.Parameters.AddWithValue("?", Trim(_doctheaddto.SpCode))
            oCmd.ExecuteNonQuery()

            sSql = "DELETE From SPECDOCMST Where DP_CODE=? AND DO_CODE=? AND SP_CODE=?"
            oCmd.CommandText = sSql
            ' The previous statement's two parameters are cleared so that exactly three bind to
            ' this statement's markers.
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", Trim(_doctheaddto.DepartmentCode))
            oCmd.Parameters.AddWithValue("?", _doctheaddto.DoCode & "")
            oCmd.Parameters.AddWithValue("?", Trim(_doctheaddto.SpCode))
            oCmd.ExecuteNonQuery()

            oTrans.Commit()
            oConn.Close()

            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then
                If oTrans IsNot Nothing Then oTrans.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
   MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of active house surgeons. A non-empty filter is matched as a
    ''' case-insensitive substring of HSC_DESC. The filter is written into the SQL text rather than
    ''' bound as a parameter, with single quotes doubled: "o'neil" becomes '%O''NEIL%'.
    ''' </summary>
    Public Function GetHouseSurgeonsList(Optional ByVal filter As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oDbfunctions As New ClassDbFunctions
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim sSql As String = ""
        Dim oDt As New DataTable()
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = oAppSettings.GetClinicalUser()
            ' SELECT * means the returned columns follow whatever the HOUSESURGEON table defines.
            sSql = "SELECT * FROM HOUSESURGEON WHERE HSC_STATUS='Y'"
            If filter <> "" Then
                sSql &= " AND upper(HSC_DESC) LIKE '%" & filter.ToUpper.Replace("'", "''") & "%'"
            End If
            oCmd.CommandText = sSql

            Using odr = oCmd.ExecuteReader()
                oDt.Load(odr)
            End Using

            Return oDt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
   MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the other lookups, any failure yields Nothing instead of an empty table.
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

End Class
