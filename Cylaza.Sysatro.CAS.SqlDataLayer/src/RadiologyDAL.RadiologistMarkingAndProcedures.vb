' Radiology data access for a hospital code: procedure categories, groups, procedures, mapped
' equipment, billing counters and display rooms are read, a user's radiologist links are saved,
' and a patient call is queued for a TV display. Each public method opens its own OleDb connection
' from the AppSettings connection string and binds positional "?" parameters in the same order as
' the placeholders appear in the SQL text. It then loads a DataTable or runs statements and closes
' the connection. Errors are logged through SaveTextToFile and not rethrown, so callers get
' Nothing (reads) or False (writes). The two write methods run their statements inside one
' transaction on that connection.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Data
Imports System.Data.OleDb


Partial Public Class RadiologyDAL

#Region "Radiology"
    ''' <summary>
    ''' Returns PC_CODE and PCC_DESC of the active categories of the given type, with Nothing bound
    ''' as an empty string; passing sWorkList "Y" also restricts the result to worklist-flagged
    ''' categories.
    ''' </summary>
    Public Function GetProcedureCategory(ByVal Type As String, Optional ByVal sWorkList As String = "") As Data.DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _dt As New Data.DataTable()
        Dim _sqlQuery As String = ""
        Try


            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' NVL(PCC_STATUS,'Y') treats a category with no status as active, so only an explicit
            ' non-'Y' status hides it.
            _sqlQuery = "SELECT PC_CODE,PCC_DESC FROM PROCATEGORY WHERE PCC_TYPE=?" & " AND NVL(PCC_STATUS,'Y')='Y'"
            ' OleDb binds parameters by position and ignores the "?" name; this one is added
            ' before the optional clause because that clause adds no placeholder.
            _OleDbCommand.Parameters.AddWithValue("?", If(Type, ""))
            ' Only the exact string "Y" enables the worklist filter and the sort; any other value,
            ' including "y", returns the rows in whatever order the database yields.
            If sWorkList = "Y" Then
                _sqlQuery = _sqlQuery & " AND nvl(PCC_RADWORKLIST,'N')='Y' order by PCC_DESC "
            End If
            _OleDbCommand.CommandText = _sqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()
            Return _dt

        Catch ex As Exception
            ' The log entry carries the class and method name, the message and the current request
            ' URL; returning Nothing means callers must test the result rather than catch an
            ' exception.
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Try path has already closed the connection, and calling Close again on a closed
            ' connection raises no error, so this covers the exception path as well.
            _OleDbConnection.Close()
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
            _AppSettings = Nothing
            'Code for closing connection
        End Try
    End Function
    ''' <summary>
    ''' Replaces the user's radiologist links for one MH code. The old USERRADIOLINK rows are
    ''' deleted, then one row is inserted per comma-separated doctor code, and all of it is
    ''' committed together. For example, sDoctorCodes "D1, D2" with default "D2" gives rows (D1,'N')
    ''' and (D2,'Y').
    ''' </summary>
    Public Function SaveUsersRadiologistMarking(ByVal sUserCode As String, ByVal sDoctorCodes As String, ByVal sDefaultDo_Code As String, ByVal MhCode As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbTransaction As OleDbTransaction = Nothing
        Dim _Doctors() As String
        Dim _sqlQuery As String = ""
        Dim sDefault As Char = "N"
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The transaction begins before the delete, so a failed insert leaves the previous
            ' links in place rather than an empty set.
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction
            ' An empty user code returns False before any statement runs; the open transaction is
            ' discarded when the Finally disposes the connection, since closing rolls back pending
            ' work. A Nothing user code throws here and is caught, also giving False.
            If sUserCode.Length > 0 Then
                _sqlQuery = "DELETE FROM USERRADIOLINK where US_CODE=? AND  MH_CODE=? "
                _OleDbCommand.Parameters.AddWithValue("?", sUserCode)
                _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            Else
                Return False
            End If
            _OleDbCommand.CommandText = _sqlQuery
            _OleDbCommand.ExecuteNonQuery()
            ' Each code is trimmed before use, so "D1, D2" and "D1,D2" insert the same rows.
            _Doctors = sDoctorCodes.Split(",")
            For i As Int32 = 0 To UBound(_Doctors)
                ' The comparison is exact and case-sensitive against the trimmed code. If no code
                ' matches the default, every row gets 'N'; a code listed twice that matches gets
                ' 'Y' on both rows.
                If sDefaultDo_Code = _Doctors(i).Trim Then
                    sDefault = "Y"
                Else
                    sDefault = "N"
                End If
                _sqlQuery = "  INSERT INTO USERRADIOLINK (US_CODE, DO_CODE, URC_DEFAULT, MH_CODE)"
                _sqlQuery = _sqlQuery & " VALUES ( ?,?,?,?)"
                ' The delete's two parameters and the previous row's four must be removed first,
                ' or the new values would bind to the wrong positions.
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("?", sUserCode)
                _OleDbCommand.Parameters.AddWithValue("?", _Doctors(i).Trim())
                _OleDbCommand.Parameters.AddWithValue("?", CStr(sDefault))
                _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
                _OleDbCommand.CommandText = _sqlQuery
                _OleDbCommand.ExecuteNonQuery()
            Next
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True

        Catch ex As Exception
            ' The transaction is Nothing when the failure came from Open or BeginTransaction, and
            ' then there is nothing to roll back.
            If _OleDbTransaction IsNot Nothing Then
                If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            End If
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active doctors linked to the user for MHCode (DO_CODE, DOC_NAME, DEFADOCTOR),
    ''' sorted by name and optionally filtered by a name fragment. When the user has no links at all
    ''' for that code, the result of GetRadiologyDoctors(MHCode, sFilter, "R"c) is returned instead.
    ''' </summary>
    Public Function GetMarkedRadiologists(ByVal sUserCode As String, Optional ByVal MHCode As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _dt As New DataTable
        Dim dtDoc As New DataTable
        Dim _sqlQuery As String = ""

        Try

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' This first query only decides which path to take; its rows are never returned.
            _sqlQuery = "SELECT * FROM USERRADIOLINK WHERE US_CODE=?" & "  AND MH_CODE =? "
            _OleDbCommand.Parameters.AddWithValue("?", sUserCode.Trim)
            _OleDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
            _OleDbCommand.CommandText = _sqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtDoc.Load(_OleDbDataReader)
            End Using
            ' The check ignores sFilter. A user with links D1 and D2 and a filter matching neither
            ' gets an empty table, not the fallback list.
            If dtDoc.Rows.Count > 0 Then
                _OleDbCommand.Parameters.Clear()
                _sqlQuery = "SELECT B.DO_CODE, "
                _sqlQuery = _sqlQuery & "  A.DOC_NAME, "
                _sqlQuery = _sqlQuery & "  B.URC_DEFAULT DEFADOCTOR "
                _sqlQuery = _sqlQuery & "FROM VW_DOCTOR A, "
                _sqlQuery = _sqlQuery & "  USERRADIOLINK B "
                _sqlQuery = _sqlQuery & "WHERE A.DO_CODE          = B.DO_CODE "
                _sqlQuery = _sqlQuery & "AND NVL(A.DOC_STATUS,'N')='Y' "
                _sqlQuery = _sqlQuery & "AND B.US_CODE            =? "
                _OleDbCommand.Parameters.AddWithValue("?", sUserCode.Trim)
                _sqlQuery = _sqlQuery & "AND B.MH_CODE            =? "
                _OleDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
                ' The MH code is bound twice because both the link row and the doctor view row
                ' must belong to the same hospital code, and each placeholder needs its own
                ' parameter.
                _sqlQuery = _sqlQuery & "AND A.MH_CODE            =? "
                _OleDbCommand.Parameters.AddWithValue("?", If(MHCode, ""))
                ' Length is tested before trimming, so a filter of spaces still adds the clause;
                ' it becomes '%%' and matches every non-null name. A Nothing filter throws here
                ' and the method returns Nothing.
                If sFilter.Length > 0 Then
                    ' The pattern is assembled in SQL, so the user text stays bound; upper on both
                    ' sides makes the match case-insensitive, e.g. "ram" matches any name
                    ' containing "RAM".
                    _sqlQuery = _sqlQuery & "and upper(DOC_NAME) like '%' || ? || '%'"
                    _OleDbCommand.Parameters.AddWithValue("?", sFilter.Trim.ToUpper)
                End If
                _sqlQuery = _sqlQuery & "Order by A.DOC_NAME"
                _OleDbCommand.CommandText = _sqlQuery
                Using _OleDbDataReader2 As OleDbDataReader = _OleDbCommand.ExecuteReader
                    _dt.Load(_OleDbDataReader2)
                End Using
                _OleDbConnection.Close()
                Return _dt
            Else
                ' The fallback is returned from inside the Try, so the Finally still disposes this
                ' method's connection afterwards.
                Return GetRadiologyDoctors(MHCode, sFilter, "R"c)
            End If
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()

            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the billing counters (OU_CODE, BCC_DESC) assigned to the user for the given module
    ''' and hospital code.
    ''' </summary>
    Public Function GetCountersOfUser(ByVal ModuleName As String, ByVal MhCode As String, ByVal UserCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim dtCounter As New DataTable
        Dim _dt As New DataTable
        Dim _sqlQuery As String = ""

        Try


            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _sqlQuery = "SELECT "
            _sqlQuery = _sqlQuery & "  BILLCOUNTER.OU_CODE, "
            _sqlQuery = _sqlQuery & "  BCC_DESC "
            _sqlQuery = _sqlQuery & "FROM "
            _sqlQuery = _sqlQuery & "  BILLCOUNTER, "
            _sqlQuery = _sqlQuery & "  ASSIGN_OUTLET "
            _sqlQuery = _sqlQuery & "WHERE "
            _sqlQuery = _sqlQuery & "  ASSIGN_OUTLET.OU_CODE          = BILLCOUNTER.OU_CODE "
            _sqlQuery = _sqlQuery & "AND ASSIGN_OUTLET.OUC_CMODULE    =? "
            _OleDbCommand.Parameters.AddWithValue("?", If(ModuleName, ""))
            _sqlQuery = _sqlQuery & "AND ASSIGN_OUTLET.US_CODE        =? "
            _OleDbCommand.Parameters.AddWithValue("?", If(UserCode, ""))
            ' Both placeholders take MhCode, so a counter with no MH_CODE compares as MhCode and
            ' is included for every hospital code. With MhCode "H1", a null counter gives
            ' 'H1'='H1' and is kept, while 'H2' is dropped.
            _sqlQuery = _sqlQuery & "AND NVL(BILLCOUNTER.MH_CODE,?)=?"
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))

            _OleDbCommand.CommandText = _sqlQuery
            Using _OleDbDataReader2 As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtCounter.Load(_OleDbDataReader2)
            End Using
            _OleDbConnection.Close()
            Return dtCounter
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()

            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the TRN_SLNO values mapped to the equipment for the hospital code; there may be
    ''' several rows or none.
    ''' </summary>
    Public Function GetRoom(ByVal MhCode As String, ByVal EqCode As String) As Data.DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim dtCounter As New DataTable
        Dim _dt As New DataTable
        Dim _sqlQuery As String = ""

        Try


            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _sqlQuery = "SELECT "
            _sqlQuery = _sqlQuery & "  TVDispRoomMapping.TRN_SLNO TRN_SLNO "
            _sqlQuery = _sqlQuery & "FROM "
            _sqlQuery = _sqlQuery & "  TVDispRoomMapping,TVPATCALLROOMS "
            _sqlQuery = _sqlQuery & "WHERE "
            _sqlQuery = _sqlQuery & "  TVDispRoomMapping.EQ_CODE   = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(EqCode, ""))
            _sqlQuery = _sqlQuery & "  AND TVDispRoomMapping.MH_CODE    =? "
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            ' The join keeps only mappings whose room number also exists in TVPATCALLROOMS.
            _sqlQuery = _sqlQuery & " AND TVDispRoomMapping.TRN_SLNO=TVPATCALLROOMS.TRN_SLNO "
            _OleDbCommand.CommandText = _sqlQuery
            Using _OleDbDataReader2 As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtCounter.Load(_OleDbDataReader2)
            End Using
            _OleDbConnection.Close()
            Return dtCounter
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()

            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Queues a patient for the equipment's display room. The patient is looked up with their
    ''' salutation, the room's current active 'RE' call is switched off, and a new active call row
    ''' is inserted with the next serial number. All of this runs in one transaction.
    ''' </summary>
    Public Function TV_SavePatient(ByVal ptno As String, ByVal EqCode As String, ByVal RoomId As String, Optional ByVal tokenno As Integer = 0) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbTransaction As OleDbTransaction
        Dim ds_Patient As New DataTable
        Dim dsTokens As New DataTable
        Dim _sqlQuery As String = ""
        Dim _MaxId As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction

            ' DECODE turns the sex code into a word, and any other or null code becomes 'Other'.
            _sqlQuery = "SELECT PT_NO,DECODE(PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX,PTN_YEARAGE,salutation.SAC_ALIAS, "
            _sqlQuery = _sqlQuery & "  PTC_PTNAME,PTC_PATIENTIMAGENAME "
            _sqlQuery = _sqlQuery & "FROM "
            _sqlQuery = _sqlQuery & "  patient,salutation "
            _sqlQuery = _sqlQuery & "WHERE "
            _sqlQuery = _sqlQuery & "  patient.PT_NO  = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            ' The Oracle (+) outer join keeps patients with no salutation, whose SAC_ALIAS then
            ' comes back null.
            _sqlQuery = _sqlQuery & " AND patient.SA_CODE  = salutation.SA_CODE(+) "

            _OleDbCommand.CommandText = _sqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                ds_Patient.Load(_OleDbDataReader)
            End Using

            ' An unknown patient number writes nothing, yet the empty transaction is still
            ' committed and True is returned.
            If ds_Patient.Rows.Count > 0 Then
                _OleDbCommand.Parameters.Clear()
                ' Held until commit so that concurrent callers take PCN_SLNO values one at a time.
                _sqlQuery = "LOCK TABLE TVPATCALLING IN EXCLUSIVE MODE"
                _OleDbCommand.CommandText = _sqlQuery
                _OleDbCommand.ExecuteNonQuery()
                ' This must run before the insert, or the new row would be switched off too; it
                ' leaves only the newest 'RE' call active for that equipment and room.
                _sqlQuery = " UPDATE TVPATCALLING "
                _sqlQuery = _sqlQuery & "   SET PCC_STATUS = 'N' "
                _sqlQuery = _sqlQuery & " WHERE EQ_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", If(EqCode, ""))
                _sqlQuery = _sqlQuery & "   AND  TRN_SLNO = ? "
                _OleDbCommand.Parameters.AddWithValue("?", If(RoomId, ""))
                _sqlQuery = _sqlQuery & "   AND  PCC_TYPE = 'RE' "
                _sqlQuery = _sqlQuery & "   AND  PCC_STATUS = 'Y' "

                _OleDbCommand.CommandText = _sqlQuery
                _OleDbCommand.ExecuteNonQuery()

                _OleDbCommand.Parameters.Clear()
                ' NVL makes the first serial 1 on an empty table; with a current maximum of 41 the
                ' new row gets 42.
                _sqlQuery = "select NVL(MAX(PCN_SLNO),0) from TVPATCALLING"
                _OleDbCommand.CommandText = _sqlQuery
                ' ExecuteScalar returns an Object; the sum is converted to a String here and bound
                ' as a string parameter.
                _MaxId = _OleDbCommand.ExecuteScalar + 1

                _sqlQuery = "    INSERT INTO TVPATCALLING (PCN_SLNO,"
                _sqlQuery = _sqlQuery & "                                 PCC_TYPE,"
                _sqlQuery = _sqlQuery & "                                 EQ_CODE,"
                _sqlQuery = _sqlQuery & "                                 TRN_SLNO,"
                _sqlQuery = _sqlQuery & "                                 PT_NO,"
                _sqlQuery = _sqlQuery & "                                 PCC_PATIENTNAME,"
                _sqlQuery = _sqlQuery & "                                 PCC_PATIENTPHOTO,"
                _sqlQuery = _sqlQuery & "                                 PCC_PGENDERAGE,"
                _sqlQuery = _sqlQuery & "                                 PCC_STATUS,VSN_TOKEN)"
                _sqlQuery = _sqlQuery & "      VALUES (?,"
                _OleDbCommand.Parameters.AddWithValue("?", _MaxId)
                _sqlQuery = _sqlQuery & "                             'RE',"
                _sqlQuery = _sqlQuery & "                             ?,"
                _OleDbCommand.Parameters.AddWithValue("?", If(EqCode, ""))
                _sqlQuery = _sqlQuery & "                             ?,"
                _OleDbCommand.Parameters.AddWithValue("?", If(RoomId, ""))
                _sqlQuery = _sqlQuery & "                             ?,"
                _OleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
                _sqlQuery = _sqlQuery & "                             ?,"
                ' With a null SAC_ALIAS the stored name is the name alone; otherwise it is alias,
                ' space, name, e.g. "Mr." and "ABC" give "Mr. ABC". Appending "" turns a DBNull
                ' into an empty string.
                _OleDbCommand.Parameters.AddWithValue("?", CStr(IIf(IsDBNull(ds_Patient.Rows(0).Item("SAC_ALIAS")) = True, ds_Patient.Rows(0).Item("PTC_PTNAME"), ds_Patient.Rows(0).Item("SAC_ALIAS") & " " & ds_Patient.Rows(0).Item("PTC_PTNAME")) & ""))
                _sqlQuery = _sqlQuery & "                             ?,"
                ' A patient without an image name gets an empty string rather than DBNull.
                _OleDbCommand.Parameters.AddWithValue("?", CStr(ds_Patient.Rows(0).Item("PTC_PATIENTIMAGENAME") & ""))
                _sqlQuery = _sqlQuery & "                             ?,"
                ' Builds text such as "Male 45 Y"; a null age leaves the value empty between the
                ' two spaces.
                _OleDbCommand.Parameters.AddWithValue("?", CStr(ds_Patient.Rows(0).Item("PTC_SEX") & " " & ds_Patient.Rows(0).Item("PTN_YEARAGE") & " Y"))
                ' The token is an Integer and is written into the SQL as a literal, 0 when the
                ' caller omits it.
                _sqlQuery = _sqlQuery & "                             'Y'," & tokenno & ")"
                _OleDbCommand.CommandText = _sqlQuery
                _OleDbCommand.ExecuteNonQuery()
            End If

            ' The commit also releases the exclusive table lock taken above.
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()

            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the procedures (pd_code, PDC_DESC) in type 'R' categories for the hospital code,
    ''' reached through category, then group, then procedure, sorted by description. A Nothing
    ''' Mh_Code or _Filter throws on Trim and the method returns Nothing.
    ''' </summary>
    Public Function GetRadiologyProcedures(ByVal Mh_Code As String, ByVal _Filter As String) As Data.DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _dt As New Data.DataTable()
        Dim _sqlQuery As String = ""
        Dim _where As String = ""
        Try


            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _sqlQuery = "              SELECT VW_PRODESCRIPTION.pd_code, VW_PRODESCRIPTION.PDC_DESC"
            _sqlQuery = _sqlQuery & "    FROM VW_PRODESCRIPTION, procategory, progroup"
            _sqlQuery = _sqlQuery & "   WHERE     procategory.pc_code = progroup.pc_code"
            _sqlQuery = _sqlQuery & "         AND progroup.pg_code = VW_PRODESCRIPTION.pg_code"
            _sqlQuery = _sqlQuery & "         AND procategory.pcc_type = 'R'"
            _sqlQuery = _sqlQuery & "         AND VW_PRODESCRIPTION.MH_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("?", Mh_Code.Trim)

            ' Unlike GetMarkedRadiologists, the filter is trimmed before its length is tested, so
            ' a blank filter adds no clause.
            If _Filter.Trim.Length > 0 Then
                _sqlQuery = _sqlQuery & " and upper(VW_PRODESCRIPTION.PDC_DESC) like '%' || ? || '%'"
                _OleDbCommand.Parameters.AddWithValue("?", _Filter.Trim.ToUpper)
            End If

            _sqlQuery = _sqlQuery & "ORDER BY VW_PRODESCRIPTION.PDC_DESC ASC "
            _OleDbCommand.CommandText = _sqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()
            Return _dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
            'Code for closing connection
        End Try
    End Function
    ''' <summary>
    ''' Returns the procedure groups (PG_CODE, PGC_DESC) under type 'R' categories, optionally
    ''' filtered by a description fragment and sorted by description; Mh_Code plays no part in the
    ''' query.
    ''' </summary>
    Public Function GetRadiologyProgroup(ByVal Mh_Code As String, ByVal _Filter As String) As Data.DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _dt As New Data.DataTable()
        Dim _sqlQuery As String = ""
        Dim _where As String = ""
        Try


            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            _sqlQuery = " SELECT progroup.PG_CODE, "
            _sqlQuery = _sqlQuery & "   progroup.PGC_DESC "
            _sqlQuery = _sqlQuery & " FROM procategory, "
            _sqlQuery = _sqlQuery & "   progroup "
            _sqlQuery = _sqlQuery & " WHERE progroup.PC_CODE   = procategory.PC_CODE "
            _sqlQuery = _sqlQuery & " AND procategory.pcc_type = 'R'"

            ' Without a filter the command carries no parameters at all, since the base query has
            ' no placeholders.
            If _Filter.Trim.Length > 0 Then
                _sqlQuery = _sqlQuery & " and upper(progroup.PGC_DESC) like '%' || ? || '%'"
                _OleDbCommand.Parameters.AddWithValue("?", _Filter.Trim.ToUpper)
            End If
            _sqlQuery = _sqlQuery & " ORDER BY progroup.PGC_DESC ASC "

            _OleDbCommand.CommandText = _sqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()
            Return _dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
            'Code for closing connection
        End Try
    End Function
    ''' <summary>
    ''' Returns the active equipment mapped to one procedure code, sorted by name; a null EQ_STATUS
    ''' counts as active.
    ''' </summary>
    Public Function getmappedequipments(ByVal pd_code As String) As Data.DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        Dim _dt As New Data.DataTable()
        Dim _sqlQuery As String = ""
        Dim _where As String = ""
        Try


            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' initcap is applied only to the returned eqname column, while the ORDER BY uses the
            ' stored EQ_NAME, so the sort follows the original casing.
            _sqlQuery = " SELECT initcap(EQUIPMENTS.EQ_NAME) eqname, "
            _sqlQuery = _sqlQuery & "   EQUIPMENTS.EQ_CODE "
            _sqlQuery = _sqlQuery & " FROM equipment_proceduremapping, "
            _sqlQuery = _sqlQuery & "   EQUIPMENTS "
            _sqlQuery = _sqlQuery & " WHERE EQUIPMENTS.EQ_CODE   = equipment_proceduremapping.EQ_CODE "
            _sqlQuery = _sqlQuery & " AND NVL(EQUIPMENTS.EQ_STATUS,'Y') = 'Y'"
            _sqlQuery = _sqlQuery & " AND equipment_proceduremapping.PD_CODE = ?"
            _OleDbCommand.Parameters.AddWithValue("?", If(pd_code, ""))

            _sqlQuery = _sqlQuery & " ORDER BY EQUIPMENTS.EQ_NAME ASC "

            _OleDbCommand.CommandText = _sqlQuery
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_OleDbDataReader)
            End Using
            _OleDbConnection.Close()
            Return _dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
            'Code for closing connection
        End Try
    End Function

#End Region

End Class
