' Reads and writes patient-feedback data in an Oracle database through OleDb. It covers feedback
' options, rankings, question groups and forms, user-to-employee rights links, feedback lists,
' front-desk patient lists and PSI score reports. Each public method opens its own connection from
' AppSettings.GetConnectionString and builds one SQL string, appending optional caller-supplied
' predicates as raw SQL text. It then loads the result into a DataTable or reads a scalar, and
' disposes the command and connection in Finally. Most failures are written to the AppSettings log
' and turned into Nothing or False, so callers must check for Nothing rather than expect an
' exception. Only SaveUsersEmployeeMarking and AttachFeedBackFile write data, each inside a single
' transaction.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
''' <summary>
''' The class holds no state, so every method can be called on its own in any order. Each call
''' creates a fresh AppSettings, OleDbConnection and OleDbCommand and releases them before it
''' returns. The exception logging reads HttpContext.Current.Request.RawUrl, so these methods expect
''' to run while an ASP.NET request is being served.
''' </summary>
Public Class PFeedBackDAL

#Region "Get 4 Options on PF OPD Room Settings"
    ''' <summary>
    ''' Returns the MULTIHOSPITAL flag for whether patient feedback works without OPD rooms, for the
    ''' hospital code given. NVL turns a NULL column into 'N', so a matching row yields the stored
    ''' flag or 'N'. The method returns Nothing when no row matches or when the query fails.
    ''' </summary>
    Public Function GetPFOPDRoomSettings(ByVal sMHCode As String) As String

        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbSchClnAge As New AppSettings
        Dim sSql As String = "", sPFOpdRoomSeetings As String = "N", sSettingsVal As String
        Try
            oConn.ConnectionString = dbSchClnAge.GetConnectionString()
            oConn.Open()
            ocmd.Connection = oConn
            ' The code is trimmed and each single quote is doubled before it is placed inside the
            ' quoted literal. For example, O'K is sent as 'O''K'.
            sSql = "SELECT NVL(MHC_PFWITHOUTOPDROOMS,'N') WITHOUTOPDROOMS FROM MULTIHOSPITAL WHERE MH_CODE='" & Replace(sMHCode.Trim, "'", "''") & "'"
            ocmd.CommandText = sSql
            ' ExecuteScalar returns the first column of the first row. With no matching hospital
            ' it returns Nothing, and that Nothing is what the caller receives.
            sPFOpdRoomSeetings = ocmd.ExecuteScalar()
            sSettingsVal = sPFOpdRoomSeetings
            Return sSettingsVal
        Catch Ex As Exception
            ' Logs the declaring type, the method name, the exception message and the current
            ' request URL through AppSettings.SaveTextToFile. The caller then receives Nothing
            ' instead of the exception.
            dbSchClnAge.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Lists the active feedback options (PFC_STATUS='Y'), sorted by option text. sFilter is raw
    ''' SQL placed after WHERE and then ANDed with the status check. It must therefore be a complete
    ''' predicate without a leading AND, for example "PFOP_SLNO=3".
    ''' </summary>
    Public Function GetOptions(Optional ByVal sFilter As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = " select PFOP_SLNO,  "
            sSql &= "   PFC_OPTION , "
            sSql &= "   PFC_OPSHNAME,  "
            sSql &= "   PFC_STATUS  from PFOPTIONS"
            ' Two branches are needed because the status condition has to follow either WHERE or
            ' the caller's predicate. With an empty filter, the status check becomes the whole
            ' WHERE clause.
            If sFilter.Length > 0 Then
                sSql &= " WHERE " & sFilter.Trim
                sSql &= " AND PFC_STATUS='Y'"
            Else
                sSql &= " WHERE PFC_STATUS='Y'"
            End If
            sSql &= "   ORDER BY PFC_OPTION ASC "

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#Region "Save Users - Patient Feedback"

    ''' <summary>
    ''' Replaces the full set of PF-module employee links for one user. It deletes every USEREMPLINK
    ''' row with CMODULE='PF' for sUserCode, then inserts one row per employee code, all in one
    ''' transaction. The three comma-separated lists are matched by position. The method returns
    ''' True after commit and False on an empty user code or any failure.
    ''' </summary>
    Public Function SaveUsersEmployeeMarking(ByVal sUserCode As String, ByVal sEmpCodes As String, ByVal VerifyRights As String, ByVal ActionRights As String) As Boolean
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim oTx As OleDbTransaction
        Dim ActRights() As String
        Dim EmpCodes() As String
        Dim VerifRights() As String
        Dim strSql As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            oTx = oConn.BeginTransaction()
            oCmd.Transaction = oTx
            ' An empty user code returns False before any DELETE or INSERT runs. This keeps an
            ' empty code from matching rows. The Finally block still disposes the connection and
            ' the open transaction.
            If sUserCode.Length > 0 Then
                strSql = "DELETE FROM USEREMPLINK where CMODULE='PF'  AND US_CODE='" & Replace(sUserCode, "'", "''") & "'  "
            Else
                Return False
            End If
            oCmd.CommandText = strSql
            oCmd.ExecuteNonQuery()
            ' Each list is split on commas and indexed by the same j. The verify and action lists
            ' need at least as many entries as the employee list. A shorter list raises an index
            ' error, which rolls everything back and returns False.
            EmpCodes = sEmpCodes.Split(",")
            VerifRights = VerifyRights.Split(",")
            ActRights = ActionRights.Split(",")
            ' When sEmpCodes is blank the upper bound becomes -1, so the loop body never runs. The
            ' call then only removes the user's existing PF links, which is how all markings are
            ' cleared. Without this check, Split would yield one empty code and insert a row with
            ' a blank employee.
            For j = 0 To If(sEmpCodes.Trim.Length = 0, -1, UBound(EmpCodes))
                strSql = " INSERT INTO USEREMPLINK ( "
                strSql &= "   US_CODE, EM_CODE, CMODULE,URC_VERIFY,URC_ACTION)  "
                ' For example, sEmpCodes "E1,E2", VerifyRights "Y,N" and ActionRights "N,Y" insert
                ' (user,E1,'PF','Y','N') and (user,E2,'PF','N','Y'). Each piece is trimmed and its
                ' quotes are doubled.
                strSql &= "VALUES ( '" & Replace(sUserCode, "'", "''") & "','" & Replace(EmpCodes(j).Trim, "'", "''") & "','PF','" & Replace(VerifRights(j).Trim, "'", "''") & "','" & Replace(ActRights(j).Trim, "'", "''") & "')"
                oCmd.CommandText = strSql
                oCmd.ExecuteNonQuery()
            Next
            oTx.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            ' Rolling back here undoes the DELETE as well, so a failed insert leaves the user's
            ' previous links unchanged instead of deleting them.
            If oTx IsNot Nothing Then oTx.Rollback()
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the employees linked to a user in USEREMPLINK, with employee name and verify/action
    ''' rights, ordered by name. Passing sEmpCode narrows the result to one link. This is how a
    ''' caller checks whether a single employee is already marked.
    ''' </summary>
    Public Function GetMarkedEmployees(ByVal sUserCode As String, Optional sEmpCode As String = "") As DataTable

        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            strSql = "    select  B.US_CODE,B.EM_CODE EMP_CODE, A.EMC_NAME EMP_NAME,B.URC_VERIFY VER_RIGHTS,B.URC_ACTION ACT_RIGHTS "
            ' EMPMASTER is inner-joined, so links to employee codes missing from EMPMASTER are not
            ' returned. The (+) on Users keeps links whose user code has no Users row.
            strSql &= " from EMPMASTER A, USEREMPLINK B, Users C where A.EM_CODE= B.EM_CODE and B.US_CODE= C.US_CODE(+)  "
            strSql &= "and B.US_CODE='" & Replace(sUserCode.Trim, "'", "''") & "' "
            If Not sEmpCode.Trim.Length = 0 Then
                strSql &= "and B.EM_CODE='" & Replace(sEmpCode.Trim, "'", "''") & "' "
            End If
            strSql &= "ORDER BY  A.EMC_NAME "

            oCmd.CommandText = strSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            oConn.Close()

            Return dt

        Catch ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active ranking levels with their numeric value, highest PFN_VALUE first. Unlike
    ''' GetOptions, the status check is always in WHERE, so sFilter is ANDed on and is given without
    ''' a leading AND.
    ''' </summary>
    Public Function GetRanks(Optional ByVal sFilter As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = " select PFRANKID,  "
            sSql &= "   PFC_RANK , "
            sSql &= "   PFC_SHNAME,  "
            sSql &= "   PFN_VALUE,  "
            sSql &= "   PFC_STATUS  from PFRANKING"
            ' NVL makes a NULL status count as 'N', so rows with no status are excluded.
            sSql &= " WHERE NVL(PFC_STATUS,'N')='Y' "
            If sFilter.Length > 0 Then
                sSql &= " And " & sFilter.Trim
            End If
            sSql &= "   ORDER BY PFN_VALUE DESC "

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the active rows in PFRANKING using the same status rule as GetRanks. This lets a
    ''' caller size a ranking scale without loading the rows.
    ''' </summary>
    Public Function GetRanksCnt() As Integer
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim ioCount As Integer = 0
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = "Select count(PFRANKID)  from PFRANKING"
            sSql &= " WHERE NVL(PFC_STATUS,'N')='Y' "

            ocmd.CommandText = sSql
            ioCount = ocmd.ExecuteScalar()
            Return ioCount
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' The return type is Integer, so Nothing arrives as 0. A failed count therefore looks
            ' the same as having no active ranks.
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#End Region


#Region "Group and Form"
    ''' <summary>
    ''' Lists active feedback groups ordered by description. sFilter is appended directly after
    ''' GRC_STATUS='Y' with no separator. A caller must start it with " AND ", for example " AND
    ''' GR_CODE='G1'".
    ''' </summary>
    Public Function GetGroup(Optional ByVal sFilter As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = " select GR_CODE,  "
            sSql &= "   GRC_DESC , "
            sSql &= "   GRC_ALIAS,  "
            sSql &= "   GRC_STATUS,  "
            sSql &= "   US_CODE,  "
            sSql &= "   GRD_EDDATE  from FBGROUP WHERE GRC_STATUS='Y'"
            If sFilter.Length > 0 Then
                sSql &= sFilter.Trim
            End If
            sSql &= " ORDER BY GRC_DESC ASC "

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active subgroups together with their parent group's description, through an inner join
    ''' on GR_CODE. Subgroups whose group code has no FBGROUP row are therefore omitted. sFilter is
    ''' joined with AND by the method, so it is passed as a bare predicate.
    ''' </summary>
    Public Function GetSubGroup(Optional ByVal sFilter As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = " select A.SG_CODE,  "
            sSql &= "   B.GRC_DESC, "
            sSql &= "  A.SGC_DESC,  "
            sSql &= "   A.SGC_STATUS,  "
            sSql &= "   A.US_CODE,  "
            sSql &= "   A.SGD_EDDATE  FROM  FBSUBGROUP A,FBGROUP B WHERE A.GR_CODE=B.GR_CODE and A.SGC_STATUS='Y'"
            If sFilter.Length > 0 Then
                sSql &= " AND " & sFilter.Trim
            End If
            sSql &= " AND A.SGC_STATUS='Y' "
            sSql &= "   ORDER BY A.SGC_DESC ASC "

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the question rows of feedback forms, one per FEEDBACKDETL line, with group, subgroup
    ''' and option text, and a serial number. The optional rights column says whether UserCode may
    ''' act on a given IP admission or OP patient. It is chosen by Type and Number and is empty text
    ''' when Type is neither "I" nor "O".
    ''' </summary>
    Public Function GetFeedBackFormMaster(Optional ByVal sFilter As String = "", Optional ByVal Type As String = "", Optional ByVal UserCode As String = "", Optional ByVal Number As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            ' SiNo numbers the rows 1, 2, 3… in the order FBORDER, group, subgroup, option. The
            ' final ORDER BY sorts only on FBORDER, so ties inside one FBORDER may come back in a
            ' different order from their SiNo.
            sSql = " select ROW_NUMBER() OVER (ORDER BY B.FBORDER,C.GRC_DESC,D.SGC_DESC,E.PFC_OPTION ASC) SiNo,A.FB_SLNO,A.FBC_FORMNAME,A.FBC_SHNAME,B.PFOP_SLNO, "
            sSql &= " B.GR_CODE,B.SG_CODE,C.GRC_DESC,D.SGC_DESC,A.US_CODE,A.ED_DATE,B.FBORDER, "

            If Not Type = "" Then
                ' For inpatients, the method counts PFROOMRIGHTS rows on the bed recorded in
                ' IPADMISS for admission Number that belong to any employee linked to UserCode.
                ' DECODE turns the count into text: 0 gives 'false' and any other count, such as
                ' 2, gives 'true'.
                If Type = "I" Then
                    sSql &= "     DECODE(NVL((SELECT COUNT (*) "
                    sSql &= "            FROM PFROOMRIGHTS "
                    sSql &= "           WHERE BD_CODE IN (SELECT BD_CODE "
                    sSql &= "                               FROM IPADMISS "
                    sSql &= "                              WHERE IP_NO = '" & Replace(Number, "'", "''") & "') "
                    sSql &= "                 AND EM_CODE IN (SELECT EM_CODE "
                    sSql &= "                                   FROM USEREMPLINK "
                    sSql &= "                                  WHERE US_CODE = '" & Replace(UserCode, "'", "''") & "')),'0'),'0','false','true') rights, "

                ElseIf Type = "O" Then
                    ' For outpatients, the method checks whether any employee linked to UserCode
                    ' has PFOPDTYPERIGHTS on an OPD type whose PTC_CODE equals the PT_CODE of
                    ' patient Number. The count maps to 'false'/'true' the same way as in the
                    ' inpatient branch.
                    sSql &= "  DECODE ( "
                    sSql &= "            NVL ( "
                    sSql &= "               (SELECT COUNT (*) "
                    sSql &= "                  FROM PFOPDTYPERIGHTS "
                    sSql &= "                 WHERE OPDC_CODE IN "
                    sSql &= "                          (SELECT OPDC_CODE "
                    sSql &= "                             FROM OPDMASTER "
                    sSql &= "                            WHERE PTC_CODE = (SELECT PT_CODE "
                    sSql &= "                                                FROM PATIENT "
                    sSql &= "                                               WHERE PT_NO = '" & Replace(Number, "'", "''") & "')) "
                    sSql &= "                       AND EM_CODE IN (SELECT EM_CODE "
                    sSql &= "                                         FROM USEREMPLINK "
                    sSql &= "                                        WHERE US_CODE = '" & Replace(UserCode, "'", "''") & "')), "
                    sSql &= "               '0'), "
                    sSql &= "            '0', 'false', "
                    sSql &= "            'true') "
                    sSql &= "            rights, "
                Else
                    sSql &= " '' rights, "
                End If
            Else
                sSql &= " '' rights, "
            End If

            ' The three DECODEs turn FBC_STATUS into an image path, a tooltip text and a Yes/No
            ' label for display. 'Y' and 'N' get fixed values, and any other value gives empty
            ' text.
            sSql &= " decode(B.FBC_STATUS ,'Y','~/img/Rejected.png','N','~/img/Approved.png','') img,"
            sSql &= " decode(B.FBC_STATUS ,'Y','Inactive Option / Question','N','Active Option / Question','') TT,"
            sSql &= " decode(B.FBC_STATUS ,'Y','Yes','N','No','') FBC_STATUS,"
            sSql &= " E.PFC_OPTION,E.PFC_OPSHNAME "
            sSql &= " FROM FEEDBACKMASTER A,FEEDBACKDETL B,FBGROUP C,FBSUBGROUP D,PFOPTIONS E "
            ' The (+) marks keep form headers that have no detail lines and detail lines without
            ' an option. sFilter is ANDed after these joins as a bare predicate.
            sSql &= " WHERE A.FB_SLNO =B.FB_SLNO (+) AND B.PFOP_SLNO=E.PFOP_SLNO (+) "
            sSql &= " AND B.GR_CODE =C.GR_CODE  AND B.SG_CODE=D.SG_CODE "

            If sFilter.Length > 0 Then
                sSql = sSql & " AND " & sFilter.Trim
            End If
            sSql &= "   ORDER BY FBORDER ASC    "

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists feedback form headers from FEEDBACKMASTER ordered by form name. A blank or
    ''' whitespace-only sFilter is treated as no filter. Otherwise it becomes the whole WHERE
    ''' clause.
    ''' </summary>
    Public Function GetFBFormNames(Optional ByVal sFilter As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = " select A.FB_SLNO,A.FBC_FORMNAME,A.FBC_SHNAME,A.US_CODE,A.ED_DATE,A.FBC_STATUS"
            sSql &= " FROM FEEDBACKMASTER A "
            If sFilter.Trim.Length > 0 Then
                sSql &= " WHERE " & sFilter.Trim
            End If

            sSql &= "   ORDER BY A.FBC_FORMNAME ASC "

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts FEEDBACKMASTER rows matching an optional bare predicate. ExecuteScalar's numeric
    ''' result is converted to a string, so zero matches gives "0". A failed query gives Nothing.
    ''' </summary>
    Public Function GetFBFormCount(Optional ByVal sFilter As String = "") As String
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable, strCount As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn

            sSql = " select COUNT(*) AS COUNT"
            sSql &= " FROM FEEDBACKMASTER  "
            If sFilter.Length > 0 Then
                sSql = sSql & " WHERE " & sFilter.Trim
            End If

            ocmd.CommandText = sSql
            strCount = ocmd.ExecuteScalar
            Return strCount
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores the attachment details (file name, date, uploading user, remarks) on one PFBMASTER
    ''' record chosen by FeedBackSlNo. It then hands back the same dto it received. FileName,
    ''' FileUpLoadUser and FileRemarks must not be Nothing, because each is trimmed; a Nothing value
    ''' fails and is logged.
    ''' </summary>
    Public Function AttachFeedBackFile(ByVal _pfDto As PFeedBackDto) As PFeedBackDto
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim oTx As OleDbTransaction
        Dim strSql As String = ""
        Dim DbVer As String = ""
        Dim Empcode As String = ""
        Dim iFbPMId As Long = 0
        Dim iPFBId As Long = 0
        Dim editUser As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTx = oConn.BeginTransaction()
            oCmd.Transaction = oTx

            strSql = " UPDATE PFBMASTER SET "
            strSql &= " FTP_FBFILENAME = "
            strSql &= " '" & Replace(_pfDto.FileName.Trim, "'", "''") & "', "
            strSql &= " FTP_FBFILEDATE = "
            ' The date is written with the invariant culture as dd/MM/yyyy and parsed by to_date
            ' with the same mask. For example, 5 March 2024 is sent as '05/03/2024', so the
            ' server's locale settings do not change which day is stored.
            strSql &= "  to_date('" & _pfDto.FileDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
            strSql &= " FTP_FBFILE_US_CODE = "
            strSql &= " '" & Replace(_pfDto.FileUpLoadUser.Trim, "'", "''") & "', "
            strSql &= " FTP_FBFILE_REMARKS = "
            strSql &= " '" & Replace(_pfDto.FileRemarks.Trim, "'", "''") & "' "
            strSql &= " WHERE  PFB_SLNO ="
            ' FeedBackSlNo goes into the SQL as an unquoted numeric literal.
            strSql &= _pfDto.FeedBackSlNo & " "
            oCmd.CommandText = strSql
            oCmd.ExecuteNonQuery()

            oTx.Commit()
            oConn.Close()
            Return _pfDto
        Catch ex As Exception
            If oTx IsNot Nothing Then oTx.Rollback()
            ' This Catch has no Return statement, so after logging the function ends and gives the
            ' caller Nothing instead of the dto.
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#End Region

#Region "FeedBack"
    ''' <summary>
    ''' Builds the feedback work list for a user. It joins each PFBMASTER record to the patient and
    ''' salutation and adds counts of action-required lines and of actionable lines in the user's
    ''' groups, plus an IP/OP rights flag. It narrows the list by date range, type, status word,
    ''' patient and an extra bare predicate, and orders it by feedback serial number.
    ''' </summary>
    Public Function GetFeedBackList(ByVal UserCode As String, ByVal dFromDate As Date, ByVal dTodate As Date, Optional ByVal Type As String = "", Optional ByVal Status As String = "", Optional ByVal PatientId As String = "", Optional ByVal Flag As String = "", Optional ByVal _sFilter As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = " SELECT "
            sSql &= " decode(A.PFBTYPE ,'I','IP','O','OP','') fb_Type,A.IP_NO fb_IpNo,TO_CHAR (A.ADMN_DATE, 'dd/mm/yyyy')  fb_AdmnDate,  TO_CHAR(A.ENTER_DATE,'dd/mm/yyyy') feedbackDAte,TO_CHAR (A.DISC_DATE, 'dd/mm/yyyy')  fb_DiscDate,"
            sSql &= " A.CONS_DATE fb_ConsDate,B.PT_NO fb_PtNo,B.PTC_PTNAME fb_PtName,A.FB_SLNO fb_formSlNo,A.PFB_SLNO fb_pfbSlNo,TO_CHAR (DECODE(A.PFBTYPE,'I',A.DISC_DATE,'O',A.CONS_DATE), 'dd/mm/yyyy')  fb_editDate, "
            sSql &= " TO_CHAR (decode(A.PFBTYPE ,'I',A.ADMN_DATE,'O',A.CONS_DATE,''), 'dd/mm/yyyy') consultOrDischDate,A.PSI,"
            sSql &= " B.PTC_SEX Sex ,A.PFB_PENDING fb_PendStatus,A.PFB_VERIFIED fb_ActionStatus,A.FBC_FORMNAME, "
            sSql &= " A.PFB_CLOSED fb_ClosedStatus,A.PFB_CANCELED fb_CancStatus,B.PTC_MOBILE fb_PtMob,"
            ' ActionReq is the number of detail lines in this feedback marked PFB_ACTIONREQ='Y'. A
            ' value of 0 means nothing on the form asks for action.
            sSql &= " (SELECT COUNT(*) FROM PFBDETL WHERE PFB_SLNO = A.PFB_SLNO AND PFB_ACTIONREQ='Y') ActionReq ,"

            If Not Type = "" Then
                ' The rights flag uses the same count as GetFeedBackFormMaster. It correlates on
                ' the row's own IP_NO or PT_NO instead of a passed number, so every listed
                ' feedback gets its own 'true'/'false'.
                If Type = "I" Then
                    sSql &= "     DECODE(NVL((SELECT COUNT (*) "
                    sSql &= "            FROM PFROOMRIGHTS "
                    sSql &= "           WHERE BD_CODE IN (SELECT BD_CODE "
                    sSql &= "                               FROM IPADMISS "
                    sSql &= "                              WHERE IP_NO = A.IP_NO) "
                    sSql &= "                 AND EM_CODE IN (SELECT EM_CODE "
                    sSql &= "                                   FROM USEREMPLINK "
                    sSql &= "                                  WHERE US_CODE = '" & Replace(UserCode, "'", "''") & "')),'0'),'0','false','true') rights, "

                ElseIf Type = "O" Then
                    sSql &= "  DECODE ( "
                    sSql &= "            NVL ( "
                    sSql &= "               (SELECT COUNT (*) "
                    sSql &= "                  FROM PFOPDTYPERIGHTS "
                    sSql &= "                 WHERE OPDC_CODE IN "
                    sSql &= "                          (SELECT OPDC_CODE "
                    sSql &= "                             FROM OPDMASTER "
                    sSql &= "                            WHERE PTC_CODE = (SELECT PT_CODE "
                    sSql &= "                                                FROM PATIENT "
                    sSql &= "                                               WHERE PT_NO = A.PT_NO)) "
                    sSql &= "                       AND EM_CODE IN (SELECT EM_CODE "
                    sSql &= "                                         FROM USEREMPLINK "
                    sSql &= "                                        WHERE US_CODE = '" & Replace(UserCode, "'", "''") & "')), "
                    sSql &= "               '0'), "
                    sSql &= "            '0', 'false', "
                    sSql &= "            'true') "
                    sSql &= "            rights, "
                Else
                    sSql &= " '' rights, "
                End If
            Else
                sSql &= " '' rights, "
            End If

            sSql &= " B.PTD_DOB Dob,INITCAP(NVL(B.PTC_NATIONALITY,' ')) Nationality,"
            sSql &= " NVL(PTN_YEARAGE,0) YearAge, NVL(PTN_MONTHAGE,0) MonthAge,"
            sSql &= " NVL(PTN_DAYAGE,0) DayAge,B.PTC_PATIENTIMAGENAME PatientPhoto,B.VSC_SLNO fb_VscSlNo,"
            sSql &= " B.VSD_DATE fb_VscDate,C.SAC_ALIAS fb_AliasName,"
            ' COUNTMNO counts the detail lines of this feedback that have PFB_ACTION_STATUS='Y'
            ' and whose group is covered by PFGROUPRIGHTS for any employee linked to UserCode. A
            ' line is counted once for each matching rights row.
            sSql &= "(SELECT COUNT(*)   "
            sSql &= "FROM PFGROUPRIGHTS,   "
            sSql &= "  PFBDETL "
            sSql &= "WHERE PFGROUPRIGHTS.GR_CODE  =PFBDETL.GR_CODE   "
            sSql &= "AND PFBDETL.PFB_ACTION_STATUS='Y'   "
            sSql &= "AND PFBDETL.PFB_SLNO         =A.PFB_SLNO   "
            sSql &= "AND PFGROUPRIGHTS.EM_CODE   IN    "
            sSql &= "  (SELECT EM_CODE FROM USEREMPLINK WHERE US_CODE = '" & Replace(UserCode, "'", "''") & "'   "
            sSql &= "  ) "
            sSql &= "   )COUNTMNO"
            sSql &= " FROM PFBMASTER A,Patient B ,salutation C "
            sSql &= " WHERE A.PT_NO  =B.PT_NO (+) "
            sSql &= " AND B.SA_CODE=C.SA_CODE  "

            ' With Flag empty, rows are kept whose discharge date (IP) or consultation date (OP),
            ' truncated to the day, falls between the two dates inclusive. For example, 01/03 to
            ' 03/03 keeps a discharge at 03/03 18:40. Any non-empty Flag drops the date range
            ' entirely.
            If Flag = "" Then
                sSql &= " and trunc(DECODE(A.PFBTYPE,'I',A.DISC_DATE,'O',A.CONS_DATE)) between to_date('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
                sSql &= " and  to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            If Not Type = "" Then
                sSql &= "AND A.PFBTYPE='" & Replace(Type, "'", "''") & "'"
            End If

            ' The status word picks a fixed predicate; an unrecognised word adds no status
            ' condition. "Verified" and "Unverified" both exclude closed and cancelled records.
            ' "PendingAll" keeps every record that is neither closed nor cancelled.
            ' "ActionPending" keeps verified records no longer marked pending.
            If Not Status = "" Then
                If Status.Trim = "Verified" Then
                    sSql &= "AND A.PFB_VERIFIED='Y' AND A.PFB_CLOSED='N' AND A.PFB_CANCELED='N'"
                ElseIf Status.Trim = "Unverified" Then
                    sSql &= "AND A.PFB_VERIFIED='N' AND A.PFB_CLOSED='N' AND A.PFB_CANCELED='N' "
                ElseIf Status.Trim = "Pending" Then
                    sSql &= "AND A.PFB_PENDING ='Y'"
                ElseIf Status.Trim = "Cancelled" Then
                    sSql &= "AND A.PFB_CANCELED='Y' AND A.PFB_CLOSED='N'"
                ElseIf Status.Trim = "Closed" Then
                    sSql &= "AND A.PFB_CLOSED='Y' AND A.PFB_CANCELED='N'"
                ElseIf Status.Trim = "PVerified" Then
                    sSql &= " AND  A.PFB_SLNO  =''"
                ElseIf Status.Trim = "PUnverified" Then
                    sSql &= " AND  A.PFB_SLNO  =''"
                ElseIf Status.Trim = "PPending" Then
                    sSql &= " AND  A.PFB_PENDING  ='Y' AND A.PFB_CLOSED='N' AND A.PFB_CANCELED='N'"
                ElseIf Status.Trim = "PCancelled" Then
                    sSql &= " AND  A.PFB_PENDING  ='Y' AND A.PFB_CANCELED='Y' "
                ElseIf Status.Trim = "PClosed" Then
                    sSql &= " AND  A.PFB_PENDING  ='Y' AND A.PFB_CLOSED='Y' "
                ElseIf Status.Trim = "PAll" Then
                    ' The OR branch already requires PFB_PENDING='Y', so this condition keeps
                    ' exactly the rows with PFB_PENDING='Y', whatever their closed or cancelled
                    ' flags.
                    sSql &= " AND  ( A.PFB_PENDING  ='Y' OR (A.PFB_PENDING  ='Y' AND (A.PFB_CLOSED='Y' OR A.PFB_CANCELED='Y')))"
                ElseIf Status.Trim = "PendingAll" Then
                    sSql &= " AND  A.PFB_CLOSED='N' AND A.PFB_CANCELED='N' "
                ElseIf Status.Trim = "ActionPending" Then
                    sSql &= " AND A.PFB_PENDING  ='N' AND A.PFB_VERIFIED ='Y'    "
                End If
            End If

            If Not PatientId = "" Then
                sSql &= " AND A.PT_NO='" & Replace(PatientId, "'", "''") & "'"
            End If

            ' _sFilter is ANDed on as a bare predicate. It may refer to the A (PFBMASTER), B
            ' (Patient) and C (salutation) aliases.
            If Not _sFilter = "" Then
                sSql &= " AND " & _sFilter
            End If

            sSql &= "   ORDER BY A.PFB_SLNO ASC "

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the answered lines of feedback records, one row per PFBDETL line, with group and
    ''' subgroup text. Each row carries the answer value and six flags A0–A5, a status flag for the
    ''' user's group rights and an IP/OP rights flag. It also carries the header's attachment
    ''' columns. _sFilter is appended directly and must start with " AND ", usually to pick one
    ''' PFB_SLNO.
    ''' </summary>
    Public Function GetFeedBack(Optional ByVal _sFilter As String = "", Optional ByVal UserCode As String = "", Optional ByVal Type As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = "  select "
            sSql &= " ROW_NUMBER() OVER (ORDER BY B.FBORDER,C.GRC_DESC,D.SGC_DESC,B.PFC_OPTION ASC) SiNo,A.PSI,A.PFB_SLNO,A.FB_SLNO,A.FBC_COMMENT,B.PFOP_SLNO,B.PFC_OPTION,B.GR_CODE,B.SG_CODE,"
            sSql &= " A.FTP_FBFILENAME , A.FTP_FBFILEDATE , A.FTP_FBFILE_US_CODE,  A.FTP_FBFILE_REMARKS, "
            ' The A0…A5 columns turn the single answer value into one 'true' among six flags. For
            ' example, PFB_ANSVALUE 4 gives A4='true' and A0, A1, A2, A3, A5='false'; a NULL
            ' answer gives all 'false'.
            sSql &= " B.PFB_ANSVALUE,decode(B.PFB_ANSVALUE,5,'true','false') A5,A.PFB_VERIFIED,DECODE(NVL(PFB_ACTIONREQ,'N'),'N','false','true') ActionReq, "
            ' status is 'true' when at least one employee linked to UserCode has PFGROUPRIGHTS on
            ' the line's group, and 'false' otherwise.
            sSql &= "    DECODE ( "
            sSql &= "            NVL ( "
            sSql &= "               (SELECT COUNT(*) "
            sSql &= "                  FROM PFGROUPRIGHTS "
            sSql &= "                 WHERE GR_CODE = B.GR_CODE "
            sSql &= "                       AND PFGROUPRIGHTS.EM_CODE IN (SELECT EM_CODE "
            sSql &= "                                                       FROM USEREMPLINK "
            sSql &= "                                                      WHERE US_CODE = '" & Replace(UserCode, "'", "''") & "')), "
            sSql &= "               '0'), "
            sSql &= "            '0', 'false', "
            sSql &= "            'true') "
            sSql &= "            status, "

            If Not Type = "" Then
                If Type = "I" Then
                    sSql &= "     DECODE(NVL((SELECT COUNT(*) "
                    sSql &= "            FROM PFROOMRIGHTS "
                    sSql &= "           WHERE BD_CODE IN (SELECT BD_CODE "
                    sSql &= "                               FROM IPADMISS "
                    sSql &= "                              WHERE IP_NO = A.IP_NO) "
                    sSql &= "                 AND EM_CODE IN (SELECT EM_CODE "
                    sSql &= "                                   FROM USEREMPLINK "
                    sSql &= "                                  WHERE US_CODE = '" & Replace(UserCode, "'", "''") & "')),'0'),'0','false','true') rights, "

                ElseIf Type = "O" Then
                    sSql &= "  DECODE ( "
                    sSql &= "            NVL ( "
                    sSql &= "               (SELECT COUNT (*) "
                    sSql &= "                  FROM PFOPDTYPERIGHTS "
                    sSql &= "                 WHERE OPDC_CODE IN "
                    sSql &= "                          (SELECT OPDC_CODE "
                    sSql &= "                             FROM OPDMASTER "
                    sSql &= "                            WHERE PTC_CODE = (SELECT PT_CODE "
                    sSql &= "                                                FROM PATIENT "
                    sSql &= "                                               WHERE PT_NO = A.PT_NO)) "
                    sSql &= "                       AND EM_CODE IN (SELECT EM_CODE "
                    sSql &= "                                         FROM USEREMPLINK "
                    sSql &= "                                        WHERE US_CODE = '" & Replace(UserCode, "'", "''") & "')), "
                    sSql &= "               '0'), "
                    sSql &= "            '0', 'false', "
                    sSql &= "            'true') "
                    sSql &= "            rights, "
                Else
                    sSql &= " '' rights, "
                End If
            Else
                sSql &= " '' rights, "
            End If

            sSql &= " decode(B.PFB_ANSVALUE,4,'true','false') A4,"
            sSql &= " decode(B.PFB_ANSVALUE,3,'true','false') A3,"
            sSql &= " decode(B.PFB_ANSVALUE,2,'true','false') A2,"
            sSql &= " decode(B.PFB_ANSVALUE,1,'true','false') A1,"
            sSql &= " decode(B.PFB_ANSVALUE,0,'true','false') A0,"
            sSql &= " B.PFC_OPSHNAME,B.PFB_ANSVALUE,B.PFB_REMARKS,B.PFB_ACTIONS, "
            sSql &= " B.FBORDER forder , C.GRC_DESC, D.SGC_DESC "
            sSql &= " from pfbmaster A,pfbdetl B,fbgroup C,fbsubgroup D"
            sSql &= " where A.PFB_SLNO=B.PFB_SLNO aND"
            sSql &= " D.SG_CODE = B.SG_CODE And"
            sSql &= " c.GR_CODE = b.GR_CODE "

            If _sFilter.Length > 0 Then
                sSql = sSql & _sFilter.Trim
            End If

            ' This ORDER BY uses the same keys as the ROW_NUMBER window, so SiNo runs 1, 2, 3…
            ' down the returned rows.
            sSql &= "   ORDER BY B.FBORDER,C.GRC_DESC,D.SGC_DESC,B.PFC_OPTION ASC "

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists patients with any feedback header data, ordered by patient name.
    ''' </summary>
    Public Function GetPatientsForFGeneration(ByVal dFromDate As Date, Optional ByVal Type As String = "", Optional ByVal Status As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = " SELECT decode(A.PFBTYPE ,'I','IP','O','OP','') fb_Type,A.IP_NO fb_IpNo,A.ADMN_DATE fb_AdmnDate,A.DISC_DATE fb_DiscDate,"
            sSql &= " A.CONS_DATE fb_ConsDate,B.PT_NO fb_PtNo,B.PTC_PTNAME fb_PtName, "
            sSql &= " decode(A.PFBTYPE ,'I',A.DISC_DATE,'O',A.CONS_DATE,'') consultOrDischDate,"
            sSql &= " decode(B.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Sex ,A.PFB_PENDING fb_PendStatus,A.PFB_VERIFIED fb_ActionStatus,"
            sSql &= " A.PFB_CLOSED fb_ClosedStatus,A.PFB_CANCELED fb_CancStatus,B.PTC_MOBILE fb_PtMob,"
            sSql &= " B.PTD_DOB Dob,INITCAP(NVL(B.PTC_NATIONALITY,' ')) Nationality,"
            sSql &= " NVL(PTN_YEARAGE,0) YearAge, NVL(PTN_MONTHAGE,0) MonthAge,"
            sSql &= " NVL(PTN_DAYAGE,0) DayAge,B.PTC_PATIENTIMAGENAME PatientPhoto,B.VSC_SLNO fb_VscSlNo,"
            sSql &= " B.VSD_DATE fb_VscDate,C.SAC_ALIAS fb_AliasName"
            sSql &= " FROM PFBMASTER A,Patient B ,salutation C"
            ' The (+) on A keeps every patient, including patients with no PFBMASTER record, whose
            ' feedback columns then come back NULL.
            sSql &= " WHERE A.PT_NO (+) =B.PT_NO  "
            sSql &= " AND B.SA_CODE (+)=C.SA_CODE   "

            ' When Type is given, the A.PFBTYPE test drops the outer-joined NULL rows. Only
            ' patients with a feedback of that type remain.
            If Not Type = "" Then
                sSql &= "AND A.PFBTYPE='" & Replace(Type, "'", "''") & "'"
            End If

            sSql &= "   ORDER BY B.PTC_PTNAME ASC "

            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#End Region

#Region "Front desk"

    ''' <summary>
    ''' Builds the front-desk inpatient list: each admission with patient, bed, ward, doctor,
    ''' admission reason, insurance, credit, advance and bill figures. It adds a count of feedback
    ''' records for the admission. _filter is appended straight after the join conditions and must
    ''' start with " AND ". Rows are sorted by bed number as text.
    ''' </summary>
    Public Function GetInPatientListFrontDesk(ByVal FDate As Date, Optional ByVal _filter As String = "") As DataTable
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            strSql = "   SELECT IPADMISS.IP_NO, "
            ' count is the number of PFBMASTER records for this IP number. A non-zero value shows
            ' that feedback already exists for the admission.
            strSql = strSql & "  (select count(*) from PFBMASTER where ip_no=IPADMISS.ip_NO)  count,"
            strSql = strSql & "         TO_CHAR (IPADMISS.IPD_DATE, 'dd/mm/yyyy') IPD_DATE, "
            strSql = strSql & " (SELECT TO_CHAR (MAX(REQ_DATE), 'dd/mm/yyyy') FROM DISREQUESTDETL WHERE IP_NO=IPADMISS.IP_NO) REQ_DATE,"
            strSql = strSql & "         IPADMISS.PT_NO pt_no, "
            strSql = strSql & "         patient.PTC_EMPID EmployeeID, "
            strSql = strSql & "         Patient.PTC_MOBILE, "
            strSql = strSql & "         patient.PTC_LOPHONE, "
            strSql = strSql & "         patient.PTC_LOADD1, "
            strSql = strSql & "         occupation.OCC_DESC Occupation, "
            strSql = strSql & "         patient.OC_CODE OccupationCode, "
            strSql = strSql & "         patinsurance.INS_POLICYNO policyno, "
            strSql = strSql & "         TO_CHAR (patinsurance.IND_PTO, 'dd/mm/yyyy') enddate, "
            strSql = strSql & "         insurancemaster.INC_DESC insurance, "
            strSql = strSql & "         INITCAP ( "
            strSql = strSql & "               REPLACE (SALUTATION.SAC_ALIAS, '.', '') "
            strSql = strSql & "            || '. ' "
            strSql = strSql & "            || IPADMISS.PTC_PTNAME) "
            strSql = strSql & "            PatientName, "
            strSql = strSql & "         patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            strSql = strSql & "         IPADMISS.IPD_DISC, "
            strSql = strSql & "         TO_CHAR (IPADMISS.IPD_DISC, 'dd/mm/yyyy') DiscDate, "
            strSql = strSql & "         TO_CHAR (IPADMISS.IPD_DATE, 'dd/mm/yyyy') AdmitDate, "
            strSql = strSql & "         IPADMISS.IPC_STATUS, "
            ' difdays is the length of stay in whole days, with both dates cut to the day through
            ' to_char/to_date. While IPC_STATUS is NULL it counts from admission to today.
            ' Otherwise it runs from admission to discharge. For example, admitted 01/03 23:00 and
            ' discharged 05/03 08:00 gives 4.
            strSql = strSql & "         DECODE ( "
            strSql = strSql & "            IPADMISS.IPC_STATUS, "
            strSql = strSql & "            NULL, TO_NUMBER ( "
            strSql = strSql & "                     TRUNC (SYSDATE) "
            strSql = strSql & "                     - TO_DATE (TO_CHAR (IPADMISS.IPD_DATE, 'dd-mm-yyyy'), "
            strSql = strSql & "                                'dd-mm-yyyy')), "
            strSql = strSql & "            TO_NUMBER ( "
            strSql = strSql & "               TO_DATE (TO_CHAR (IPADMISS.IPD_DISC, 'dd-mm-yyyy'), "
            strSql = strSql & "                        'dd-mm-yyyy') "
            strSql = strSql & "               - TO_DATE (TO_CHAR (IPADMISS.IPD_DATE, 'dd-mm-yyyy'), "
            strSql = strSql & "                          'dd-mm-yyyy'))) "
            strSql = strSql & "            difdays, "
            strSql = strSql & "                 ipadmiss.do_Code, "
            strSql = strSql & "         DECODE (IPADMISS.IPD_DISC, NULL, 'NO DATE',  to_char(IPADMISS.IPD_DISC,'dd/mm/yyyy') ) "
            strSql = strSql & "         as DischargeDate, "
            strSql = strSql & "         TRIM (bed.bdc_no) BedNo, "
            strSql = strSql & "         ROOMTYPE.RTC_DESC RoomType, "
            strSql = strSql & "         INITCAP (doctor.doc_name) DoctorName, "
            strSql = strSql & "         INITCAP (admnreason.rsc_desc) Reason, "
            strSql = strSql & "         admnreason.rs_code, "
            strSql = strSql & "         ipadmiss.sa_code, "
            strSql = strSql & "         NVL (IPC_DICREQSTATUS, 'N') IsDischargeReq, "
            strSql = strSql & "         NVL (ptc_precautionalert, 'N') IsPrecautionAlert, "
            strSql = strSql & "          NVL (ipadmiss.PTN_DAYAGE,0) PTN_DAYAGE, "
            strSql = strSql & "          NVL (ipadmiss.PTN_MONTHAGE,0) PTN_MONTHAGE, "
            strSql = strSql & "          NVL (ipadmiss.PTN_YEARAGE,0) PTN_YEARAGE, "
            strSql = strSql & "         DECODE (Patient.PTC_SEX, 'M', 'Male','F','Female','T', 'Transgender','Other') PTC_SEX  ,"
            strSql = strSql & "         nurstation.NSC_DESC as ns, "
            strSql = strSql & "         CUSTOMER.CUC_NAME as CUSTOMERNAME,"
            strSql = strSql & "         DISBILLMAST.DMN_CREDIT as creditlimit, "
            strSql = strSql & "         IPCREDITLIMIT.CREDIT_GIVEN as creditgiven, "
            strSql = strSql & "         ( IPCREDITLIMIT.CREDIT_LIMIT-IPCREDITLIMIT.CREDIT_GIVEN) as balencelimitedamt,  "
            strSql = strSql & "         PATIENTASSESSMENT.PAN_PNROOMDAYS as estimateddays, "
            ' advanceamount sums IPADVANCE amounts for the admission and is NULL when there are
            ' none. balencelimitedamt is credit limit minus credit given, for example 50000 −
            ' 12000 = 38000.
            strSql = strSql & "         (select  sum(IPADVANCE.ARN_AMOUNT) from IPADVANCE  Where IPADMISS.IP_NO= IPADVANCE.IP_NO group by IPADVANCE.IP_NO ) as advanceamount, "
            strSql = strSql & "         DISBILLMAST.DMN_NETAMT as netamount, "
            strSql = strSql & "         DISBILLMAST.DMN_PTPAYABLE as patientpayable, "
            ' When either insurance date exists, the policy period is shown as "dd-mm-yyyy TO
            ' dd-mm-yyyy". When both are missing, the concatenation is empty and DECODE returns
            ' empty text.
            strSql = strSql & "         decode(TO_CHAR (patinsurance.IND_PFDATE, 'dd-mm-yyyy')||to_char(patinsurance.IND_PTO, 'dd-MM-yyyy'),'','',TO_CHAR (patinsurance.IND_PFDATE, 'dd-mm-yyyy')||' TO '||to_char(patinsurance.IND_PTO, 'dd-MM-yyyy')) as  pfromdate, "
            ' disstatus maps each one-letter discharge status to a label. A NULL or unlisted
            ' status falls through to "Present IP patient".
            strSql = strSql & "decode(IPADMISS.IPC_STATUS,'R','Recovered','E','Expired','Q','Discharge On Request','U','Unchanged','D','Diagnosis Only','A','Absconded','T','Autopsy','H','Transfer to Other Hospital','O','Others','Present IP patient') as disstatus,"
            strSql = strSql & "decode(DISBILLMAST.DMC_CACR,'C','Cash','R','Credit','M','Complimentary','O','OP Credit') as paymode"
            strSql = strSql & " FROM    IPADMISS,patient,            "
            strSql = strSql & "         doctor,  "
            strSql = strSql & "         admnreason,  "
            strSql = strSql & "         bed, nurstation,Salutation , occupation, PATINSURANCE,  customer, "
            strSql = strSql & "         insurancemaster , ROOMTYPE, speciality,"

            strSql = strSql & "         IPCREDITLIMIT, "
            strSql = strSql & "         PATIENTASSESSMENT,disbillmast  "
            strSql = strSql & " where   patient.pt_no =ipadmiss.pt_no and          "
            strSql = strSql & "         ipadmiss.do_code = doctor.do_code and  "
            strSql = strSql & "         ipadmiss.rs_code = admnreason.rs_code and  "
            strSql = strSql & "         ipadmiss.bd_code = bed.bd_code and  "
            strSql = strSql & "         bed.ns_code = nurstation.ns_Code   "
            strSql = strSql & "             and patient.SA_CODE=Salutation.sa_code(+)  "
            strSql = strSql & "             AND patient.OC_CODE = occupation.OC_CODE(+) "
            strSql = strSql & "             AND ipadmiss.INS_SLNO = PATINSURANCE.INS_SLNO(+) "
            strSql = strSql & "             AND patinsurance.IN_CODE = insurancemaster.IN_CODE(+) "
            strSql = strSql & "             AND BED.RT_CODE = ROOMTYPE.RT_CODE(+) "
            strSql = strSql & "             AND speciality.sp_code(+) = doctor.sp_code "
            strSql = strSql & "             and IPADMISS.CU_CODE=CUSTOMER.CU_CODE(+) "
            strSql = strSql & "             AND IPADMISS.IP_NO =IPCREDITLIMIT.IP_NO(+)/*some  repetyation  8886*/ "
            strSql = strSql & "             and IPADMISS.IP_NO=PATIENTASSESSMENT.IP_NO(+) "
            strSql = strSql & "             and IPADMISS.DMC_SLNO=DISBILLMAST.DMC_SLNO(+) "

            If _filter.Length > 0 Then
                strSql = strSql & _filter
            End If
            strSql = strSql & " order by bdc_no "
            oCmd.CommandText = strSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the advance appointment bookings for one calendar day with doctor, speciality,
    ''' session, booking and local hospitals, editor and patient details. It adds a count of the
    ''' patient's feedback records. Results are sorted by date then appointment start time.
    ''' </summary>
    Public Function GetAppointmentDetails(ByVal dFromDate As Date) As DataTable
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            strSql = " SELECT (select count(*) from PFBMASTER where pt_no=H.PT_NO) count,"
            strSql &= "A.BK_SLNO ApBk_SLNO,A.LH_CODE ApBk_LocalHospitalCode,A.DO_CODE ApBk_DoctorCode,A.PTD_DATE ApBk_AppDate,to_char(A.PTD_DATE,'dd/MM/yyyy') ApBk_CAppDate, "
            strSql &= "A.DON_TOKEN ApBk_AppToken, A.CS_CODE ApBk_SessionCode, A.PT_NO ApBk_PtNo, A.PTD_DATETIME ApBk_AppFrom, A.PTD_TODATETIME ApBk_AppTo,  "
            ' The HH24MI numbers turn times into integers for easy range tests. For example, 09:30
            ' becomes 930 and 14:05 becomes 1405, so 930 < 1405 matches clock order.
            strSql &= " TO_NUMBER(TO_CHAR(A.PTD_DATETIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(A.PTD_TODATETIME,'HH24MI')) ApBk_AppNTo, "
            strSql &= "A.MH_CODE ApBk_AppHospitalCode,A.SA_CODE ApBk_PtSalutationCode,INITCAP(replace(I.SAC_ALIAS,'.','') || '. ' || A.PTC_NAME) ApBk_PtName,nvl(A.PTC_ADD1,' ') ApBk_PtAddress,nvl(A.PTC_EMAIL,' ') ApBk_PtEmail,  "
            strSql &= "nvl(A.PTC_MOBILE,'') ApBk_PtMobile,nvl(A.PTC_CONTACT,'') ApBk_PtPhone, nvl(A.PTC_REMARKS,'') ApBk_AppRemarks, "
            strSql &= "nvl(A.ADD_DATE,A.DOD_EDDATE) ApBk_AppCreatedOn,A.US_CODE ApBk_AppUserCode,nvl(A.PTC_STANDBY,'N') ApBk_AppStandBy,nvl(A.PTC_CONFIRM,'N') ApBk_AppConfirm, nvl(A.ADC_CANCEL,'N') ApBk_AppCancel,  "
            strSql &= "A.ADV_CANCELREMARK ApBk_AppCancelRemark,nvl(A.PTC_MARK,'N') ApBk_AppArrivalMark, A.ADV_FROM ApBk_AppFromModule, A.ADV_EDDATE EditDate , "
            strSql &= "INITCAP(B.DOC_NAME) DOC_NAME,INITCAP(C.SPC_DESC) SPC_DESC, INITCAP(D.CSC_DESC) CSC_DESC,E.MHC_DESC AppHospital,F.MHC_DESC LocalHosiptal,INITCAP(nvl(G.USC_NAME,'')) EditedBy,decode(H.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Sex, H.PTD_DOB Dob, "
            strSql &= "INITCAP(NVL(H.PTC_NATIONALITY,' ')) Nationality, NVL(PTN_YEARAGE,0) YearAge, NVL(PTN_MONTHAGE,0) MonthAge, NVL(PTN_DAYAGE,0) DayAge,H.PTC_PATIENTIMAGENAME PatientPhoto "
            strSql &= "from advbookblck A, Doctor B, Speciality C, CSession D,MultiHospital E,MultiHospital F,Users G,Patient H,salutation I where  "
            strSql &= "A.DO_CODE=B.DO_CODE and B.SP_CODE=C.SP_CODE and A.CS_CODE=D.CS_CODE AND "
            strSql &= "A.MH_CODE=E.MH_CODE and A.CS_CODE=D.CS_CODE AND A.US_CODE=G.US_CODE(+) AND "
            strSql &= "A.PT_NO=H.PT_NO(+) and A.SA_CODE=I.SA_CODE(+) AND "
            strSql &= "A.LH_CODE= F.MH_CODE "
            ' trunc removes the time part, so every booking on that date matches. The date is
            ' formatted with the invariant culture as dd/MM/yyyy to match the to_date mask.
            strSql &= "and trunc(A.PTD_DATE) = to_date('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            strSql &= " order by A.PTD_DATE, A.PTD_DATETIME"
            oCmd.CommandText = strSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists outpatient visits with doctor, department, patient, session, token, room and visit
    ''' details. It adds a count of feedback records for that patient and visit, and a flag showing
    ''' whether a visit request exists. Cancelled visit lines are left out. _filter is appended
    ''' after the joins and must start with " AND ".
    ''' </summary>
    Public Function GetOutPatientList(ByVal FDate As Date, Optional ByVal _filter As String = "") As DataTable
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim strSql As String = "", strClincUser As String = ""
        Dim str As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ' The text from GetClinicalUser is placed directly in front of the oppatientconsult
            ' table name, so it must carry any separator the table reference needs.
            strClincUser = dbBIMData.GetClinicalUser()
            oCmd.Connection = oConn
            str = "     SELECT visitdetl.vsc_slno,(select count(*) from PFBMASTER where pt_no=patient.PT_NO and VSC_SLNO=visitmast.VSC_SLNO) count,  "
            str &= "         visitdetl.pt_no, visitdetl.do_Code,(SELECT INITCAP(DEPARTMENT.DPC_DESC)   from DEPARTMENT where DEPARTMENT.DP_CODE in(SELECT DP_CODE FROM SPECIALITY WHERE SPECIALITY.SP_CODE=DOCTOR.SP_CODE)) Department, "
            str &= "         INITCAP (doctor.doc_name) DoctorName, "
            str &= "         ( SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE)||INITCAP(PTC_PTNAME) PatientName,"
            str &= "         INITCAP (patient.PTC_NATIONALITY) Nationality,  "
            str &= "         NVL (PATIENT.PTN_YEARAGE,0) PTN_YEARAGE ,  "
            str &= "         NVL (PATIENT.PTN_DAYAGE,0) PTN_DAYAGE, "
            str &= "         NVL (PATIENT.PTN_MONTHAGE,0) PTN_MONTHAGE,  "
            str &= "         PATIENT.ptc_sex,  "
            str &= "         CONSULTINGROOMMASTER.CRC_DESC,"
            str &= "         PATIENT.PTD_DOB,  "
            str &= "         PATIENT.PTC_PATIENTIMAGENAME as PtPhoto,  "
            str &= "         visitdetl.vsn_token,  "
            str &= "         visitdetl.vsc_ent,  "
            str &= "         INITCAP (csession.csc_alias) csc_alias,  "
            str &= "         NVL (visitdetl.vsc_status, 'P') vsc_status,  "
            str &= "         INITCAP (salutation.sac_alias) sac_alias,  "
            str &= "         TO_CHAR (visitmast.VSD_DATE, 'HH:MI:SS PM') AS visit,  "
            str &= "         visitmast.VSC_SLNOUNIQ,  "
            str &= "         INITCAP (PTC_LANGUAGE) PTC_LANGUAGE,  "
            str &= "         PTC_CARETYPE,  "
            str &= "         ptc_alert,  "
            str &= "         visitdetl.vsc_first,  "
            str &= "         TO_CHAR (visitdetl.VSD_DATE, 'dd/mm/yyyy') VSD_DATE, "
            str &= "         visitmast.VSC_CONTACTPERSON,  "
            str &= "         Patient.PTC_MOBILE,  "
            str &= "         vsd_apptime,  "
            str &= "         ptc_standby,  "
            str &= "         visitmast.INS_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,  "
            str &= "         NVL(patient.PTN_YEARAGE,0) YearAge, NVL(patient.PTN_MONTHAGE,0) MonthAge, NVL(patient.PTN_DAYAGE,0) DayAge,  "
            str &= "         nvl(visitkey.EMERGENCY_REG,'N') EMERGENCY, visitkey.SC_CODE SchemeCode, OPC.CONSULT_START_DATE ConsultStartTime,   "
            ' RefRequest is 'Y' when the outer-joined VisitReqmast row exists for the visit and
            ' 'N' when VRQ_SLNO is NULL.
            str &= "         decode(VRQ_SLNO,null,'N','Y') RefRequest "
            str &= "    FROM visitdetl,  "
            str &= "         patient,  "
            str &= "         doctor,  "
            str &= "         csession,  "
            str &= "         salutation,  "
            str &= "         visitmast,  "
            str &= "         visitkey, CONSULTINGROOMMASTER ,  "
            str &= "         " & strClincUser & "oppatientconsult  OPC ,VisitReqmast"
            str &= "   WHERE visitdetl.VSC_SLNO = visitmast.VSC_SLNO  "
            str &= "         AND OPC.VSC_SLNO(+)= VISITDETL.VSC_SLNO "
            str &= "         AND visitmast.VSC_SLNOUNIQ=visitkey.VSC_SLNO(+)  "
            str &= "         AND doctor.DO_CODE=visitdetl.DO_CODE  "
            str &= "         AND visitmast.VSC_SLNO=VisitReqmast.VSC_SLNO(+)  "
            str &= "         AND visitdetl.pt_no = patient.pt_no  "
            str &= "         AND visitdetl.cs_code = csession.cs_code  "
            str &= "         AND NVL (visitdetl.vsc_cancel, 'N') <> 'C'  "
            str &= "         AND patient.sa_code = salutation.sa_code  "
            str &= "         AND CONSULTINGROOMMASTER.CRC_CODE(+)=visitdetl.vsc_roomcode "

            If _filter.Length > 0 Then
                str &= _filter
            End If
            str &= " ORDER BY vsd_apptime, visitmast.VSD_DATE "

            oCmd.CommandText = str
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oConn.Close()
            Return dt
        Catch ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Counts PFBMASTER rows. sFilter is appended directly after the table name, so a caller must
    ''' pass its own WHERE, for example " WHERE PFBTYPE='I'". The count comes back as a string, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function GetFeedBackCount(ByVal sFilter As String) As String
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable, strCount As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn

            sSql = "select count(*) from PFBMASTER "
            If Not sFilter = "" Then
                sSql &= sFilter
            End If

            ocmd.CommandText = sSql
            strCount = ocmd.ExecuteScalar
            Return strCount
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Produces one row per form question (group, subgroup, option), with its PSI: the average
    ''' answer for non-cancelled feedback of the given type entered in the date range, as a
    ''' percentage of 5. A question with no answers in range gets a NULL PSI. Rows follow the form
    ''' order FBORDER.
    ''' </summary>
    Public Function GetDeptWisePSIReport(ByVal dFromDate As Date, ByVal dTodate As Date, Optional ByVal Type As String = "", Optional ByVal Group As String = "", Optional ByVal flag As String = "", Optional ByVal Form As String = "", Optional ByVal Formflag As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = "select FG.grc_desc,FS.sgc_desc,FD.gr_code,FD.sg_code,FD.pfop_slno,PO.PFC_OPTION,"
            ' avg/5*100 rescales an average answer on a 0–5 scale to a percentage, rounded to 2
            ' places. For example, answers 5, 4 and 3 average 4, which gives 80.
            sSql = sSql & "    round((select avg(PFD.PFB_ANSVALUE)/5*100  from pfbmaster PFM,pfbdetl PFD  "
            sSql = sSql & "  where(PFM.PFB_SLNO = PFD.PFB_SLNO And PFD.GR_CODE = FD.GR_CODE) "
            sSql = sSql & "  and PFD.SG_CODE=FD.SG_CODE AND PFD.PFOP_SLNO=FD.PFOP_SLNO  "
            sSql = sSql & "  and PFM.ENTER_DATE BETWEEN to_date('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:01','dd/MM/yyyy hh24:mi:ss') AND to_date('" & dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N'  ),2) PSI "
            sSql = sSql & " , Fd.Fborder "
            sSql = sSql & "  from feedbackdetl FD ,fbgroup FG ,fbsubgroup FS,pfoptions PO "
            sSql = sSql & "  where FD.SG_CODE in (  select SG_CODE from fbsubgroup "
            ' With any flag other than "All", only subgroups of the given group are used. With
            ' "All", Group is appended raw after "from fbsubgroup", so it must be empty (all
            ' subgroups) or a full clause such as "where gr_code in ('G1','G2')".
            If Not flag = "All" Then
                sSql = sSql & "where gr_code='" & Replace(Group, "'", "''") & "') "
            Else
                sSql = sSql & Group & ") "
            End If
            ' Formflag "All" takes questions from every active form (FBC_STATUS='Y'). Otherwise
            ' only the form whose FB_SLNO equals Form is used.
            If Not Formflag = "All" Then
                sSql = sSql & "  AND FD.FB_SLNO = '" & Replace(Form, "'", "''") & "' "
            Else
                sSql = sSql & "  AND FD.FB_SLNO IN (SELECT FB_SLNO FROM FEEDBACKMASTER  WHERE FBC_STATUS='Y') "
            End If
            sSql = sSql & "  AND FG.gr_code=FD.gr_code And FS.sg_code=FD.sg_code And PO.pfop_slno=FD.pfop_slno "
            ' The GROUP BY collapses duplicate FEEDBACKDETL lines for the same question and order
            ' into one row. The PSI subquery depends only on grouped columns, so it is evaluated
            ' once per row.
            sSql = sSql & "  group by FD.gr_code,FG.grc_desc,FD.sg_code,FS.sgc_desc,FD.pfop_slno,PO.PFC_OPTION,Fd.Fborder "
            sSql = sSql & "  order by Fd.Fborder, FD.gr_code,FG.grc_desc,FD.sg_code,FS.sgc_desc,PO.PFC_OPTION "
            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the same per-question PSI as GetDeptWisePSIReport, but as twelve monthly columns
    ''' JAN…DEC for one calendar year. Each month gets its own correlated subquery bounded by that
    ''' month's first and last day. year is text and goes straight into the date literals, so it
    ''' must be a four-digit year.
    ''' </summary>
    Public Function GetYearlyDeptWisePSIReport(ByVal year As String, Optional ByVal Type As String = "", Optional ByVal Group As String = "", Optional ByVal flag As String = "", Optional ByVal Form As String = "", Optional ByVal FormFlag As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            year = Replace(year, "'", "''")

            Dim str2 As String = ""
            ' str2 is the shared head of each month's subquery. Each month then appends its own
            ' date range, the type and cancel filters and the closing "),2) MON" alias. The
            ' JAN…DEC aliases are the column names callers read.
            str2 = "    round((select avg(PFD.PFB_ANSVALUE)/5*100  from pfbmaster PFM,pfbdetl PFD  "
            str2 = str2 & "  where(PFM.PFB_SLNO = PFD.PFB_SLNO And PFD.GR_CODE = FD.GR_CODE) "
            str2 = str2 & "  and PFD.SG_CODE=FD.SG_CODE AND PFD.PFOP_SLNO=FD.PFOP_SLNO  "

            sSql = "select "
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/01/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('31/01/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N'  ),2) JAN ,"
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/02/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            ' February's last day depends on the year. For example, "2024" uses 29/02 and "2023"
            ' uses 28/02. IsLeapYear converts the string to an integer, so text that is not a
            ' number makes the call fail and return Nothing.
            If System.DateTime.IsLeapYear(year) Then
                sSql = sSql & " and  to_date('29/02/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            Else
                sSql = sSql & " and  to_date('28/02/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N'  ),2) FEB ,"
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/03/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('31/03/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N'  ),2) MAR ,"
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/04/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('30/04/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N'),2) APR ,"
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/05/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('31/05/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N' ),2) MAY ,"
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/06/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('30/06/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N' ),2) JUN  , "
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/07/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('31/07/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N' ),2) JUL ,"
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/08/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('31/08/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N' ),2) AUG ,"
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/09/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('30/09/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N' ),2) SEP ,"
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/10/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('31/10/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N' ),2) OCT ,"
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/11/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('30/11/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N' ),2) NOV ,"
            sSql = sSql & str2
            sSql = sSql & " AND PFM.ENTER_DATE BETWEEN to_date('01/12/" & year & " 00:00:01','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and  to_date('31/12/" & year & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sSql = sSql & " and PFD.PFB_ANSVALUE is not null  and PFM.PFBTYPE='" & Replace(Type, "'", "''") & "' and PFM.PFB_CANCELED='N' ),2) DEC, "


            sSql = sSql & " FG.grc_desc,FS.sgc_desc,FD.gr_code,FD.sg_code,FD.pfop_slno,PO.PFC_OPTION, FD.Fborder"
            sSql = sSql & "  from feedbackdetl FD ,fbgroup FG ,fbsubgroup FS,pfoptions PO "
            sSql = sSql & "  where FD.SG_CODE in (  select SG_CODE from fbsubgroup "
            If Not flag = "All" Then
                sSql = sSql & "where gr_code='" & Replace(Group, "'", "''") & "') "
            Else
                sSql = sSql & Group & ") "
            End If
            If Not FormFlag = "All" Then
                sSql = sSql & "  AND FD.FB_SLNO = '" & Replace(Form, "'", "''") & "' "
            Else
                sSql = sSql & "  AND FD.FB_SLNO IN (SELECT FB_SLNO FROM FEEDBACKMASTER  WHERE FBC_STATUS='Y') "
            End If
            sSql = sSql & "  AND FG.gr_code=FD.gr_code And FS.sg_code=FD.sg_code And PO.pfop_slno=FD.pfop_slno "
            sSql = sSql & "  group by FD.gr_code,FG.grc_desc,FD.sg_code,FS.sgc_desc,FD.pfop_slno,PO.PFC_OPTION,FD.Fborder "
            sSql = sSql & "  order by FD.Fborder,FD.gr_code,FG.grc_desc,FD.sg_code,FS.sgc_desc,PO.PFC_OPTION "
            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#Region "Get Alloted Beds"
    ''' <summary>
    ''' Lists the beds an employee has PFROOMRIGHTS on, with bed number and ward name. Beds
    ''' optionally names bed codes to leave out. Their codes are passed as OleDb parameters rather
    ''' than spliced into the SQL text.
    ''' </summary>
    Public Function GetAssignedBeds(ByVal empNo As String, Optional ByVal Beds As String = "") As DataTable
        Dim ocmd As New System.Data.OleDb.OleDbCommand
        Dim oConn As New System.Data.OleDb.OleDbConnection
        Dim dbBIMData As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            ocmd.Connection = oConn
            sSql = " SELECT PFROOMRIGHTS.BD_CODE,BED.BDC_NO,NURSTATION.NSC_DESC FROM PFROOMRIGHTS,BED,NURSTATION "
            sSql &= " WHERE PFROOMRIGHTS.BD_CODE =BED.BD_CODE  "
            sSql &= " AND NURSTATION.NS_CODE=BED.NS_CODE AND PFROOMRIGHTS.EM_CODE= "
            sSql &= " '" & Replace(empNo, "'", "''") & "'"
            If Not Beds = "" Then
                ' Beds is split on the three-character separator ',' (quote, comma, quote). For
                ' example, the text B1','B2','B3 yields B1, B2 and B3; a single code with no
                ' separator yields one item.
                Dim bedCodes() As String = Beds.Split(New String() {"','"}, StringSplitOptions.None)
                Dim bedMarks As String = ""
                For Each bedCode As String In bedCodes
                    If bedMarks.Length > 0 Then
                        bedMarks &= ","
                    End If
                    bedMarks &= "?"
                    ' OleDb binds "?" markers by position, so each AddWithValue must run in the
                    ' same order its marker is added to bedMarks. Three codes give "NOT IN
                    ' (?,?,?)" with the three values in that order.
                    ocmd.Parameters.AddWithValue("?", bedCode)
                Next
                sSql &= " AND PFROOMRIGHTS.BD_CODE not in (" & bedMarks & ")"
            End If
            ocmd.CommandText = sSql
            Using dr As OleDbDataReader = ocmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch Ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Lists every feedback group with a status flag telling whether the employee has PFGROUPRIGHTS
    ''' on it. With no employee code, every row is 'false'. The always-true 'I'='I' lets sFilter be
    ''' appended as " AND …" without the method knowing whether a filter is present.
    ''' </summary>
    Public Function GetAssignedGroups(ByVal sEmpCode As String, Optional ByVal sFilter As String = "") As DataTable
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            strSql = " SELECT FBGROUP.GR_CODE, "
            strSql &= "       FBGROUP.GRC_DESC, "
            If Not sEmpCode = "" Then
                ' The subquery returns the group code when a rights row exists, and NVL turns no
                ' row into 0. DECODE then gives 'false' for 0 and 'true' for any found code. More
                ' than one matching rights row for the same employee and group makes the subquery
                ' fail, and the method returns Nothing.
                strSql &= "       DECODE ( "
                strSql &= "          NVL ( "
                strSql &= "             (SELECT GR_CODE "
                strSql &= "                FROM PFGROUPRIGHTS "
                strSql &= "               WHERE EM_CODE = '" & Replace(sEmpCode, "'", "''") & "' AND GR_CODE = FBGROUP.GR_CODE) , "
                strSql &= "             0), "
                strSql &= "          '0', 'false', "
                strSql &= "          'true') status"
            Else
                strSql &= "          'false' status"
            End If
            strSql &= "     FROM FBGROUP WHERE 'I'='I' "
            If Not sFilter = "" Then
                strSql &= sFilter
            End If
            strSql &= "  ORDER BY FBGROUP.GRC_DESC  "

            oCmd.CommandText = strSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oConn.Close()
            Return dt
        Catch ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#Region "OPD Types"
    ''' <summary>
    ''' Lists active OPD types with a status flag telling whether the employee has PFOPDTYPERIGHTS
    ''' on each. It uses the same subquery/NVL/DECODE pattern as GetAssignedGroups. sFilter must
    ''' start with " AND ".
    ''' </summary>
    Public Function GetOPDTypes(Optional ByVal sEmpCode As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            strSql = " SELECT OPDMASTER.OPDC_CODE, "
            strSql &= "       OPDMASTER.OPDC_DESC, "
            strSql &= "       OPDMASTER.OPDC_ALIAS, "
            strSql &= "       OPDMASTER.OPDC_STATUS, "
            strSql &= "       OPDMASTER.OPC_MHCODE, "
            If Not sEmpCode = "" Then
                strSql &= "       DECODE ( "
                strSql &= "          NVL ( "
                strSql &= "             (SELECT OPDC_CODE "
                strSql &= "                FROM PFOPDTYPERIGHTS "
                strSql &= "               WHERE EM_CODE = '" & Replace(sEmpCode, "'", "''") & "' AND OPDC_CODE = OPDMASTER.OPDC_CODE) , "
                strSql &= "             0), "
                strSql &= "          '0', 'false', "
                strSql &= "          'true') status"
            Else
                strSql &= "          'false' status"
            End If

            strSql &= "     FROM OPDMASTER WHERE 'I'='I' "
            If Not sFilter = "" Then
                strSql &= sFilter
            End If
            ' The active-status condition is added after the caller's filter. This keeps it
            ' applied while still letting sFilter follow the 'I'='I' placeholder directly.
            strSql &= " AND OPDMASTER.OPDC_STATUS = 'Y' "
            strSql &= "  ORDER BY OPDMASTER.OPDC_DESC  "

            oCmd.CommandText = strSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using

            oConn.Close()
            Return dt
        Catch ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Lists active specialities ordered by description.
    ''' </summary>
    Public Function GetSpeciality() As DataTable
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            strSql = "Select SP_CODE, SPC_DESC, SPC_ALIAS, SPC_STATUS, US_CODE, SPD_EDDATE from SPECIALITY WHERE SPC_STATUS='Y' ORDER BY SPC_DESC "
            oCmd.CommandText = strSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored remarks text for one feedback record and group from PF_GROUPREMARKS. Only
    ''' the first row's first column is used. No row gives an empty string, and a failure gives
    ''' Nothing.
    ''' </summary>
    Public Function GetRemarks(ByVal _pfRemarksDto As PFGroupRemarksDto) As String
        Dim dbBIMData As New AppSettings
        Dim oConn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim strR As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            strSql = " SELECT REMARKS "
            strSql &= "  FROM PF_GROUPREMARKS "
            strSql = strSql & " WHERE pfb_slno = '" & Replace(_pfRemarksDto.FeedBackSlNo, "'", "''") & "' AND gr_code = '" & Replace(_pfRemarksDto.GroupId, "'", "''") & "' "
            oCmd.CommandText = strSql

            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' ToString on a NULL REMARKS value (DBNull) gives an empty string, so a stored NULL
            ' and a missing row both reach the caller as "".
            If dt.Rows.Count > 0 Then
                strR = dt.Rows(0).Item(0).ToString
            Else
                strR = ""
            End If

            oConn.Close()
            Return strR
        Catch ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#Region "Get Bed No"
    ''' <summary>
    ''' Lists active beds, optionally limited to a ward and a raw " AND …" filter. Sorting splits
    ''' each bed number at its last '/'. For example, "W2/10" gives Part1 "W2" and Part2 10, so W2/9
    ''' sorts before W2/10.
    ''' </summary>
    Public Function GetBedDet(Optional ByVal BdNo As String = "", Optional ByVal sNsCode As String = "", Optional ByVal _filter As String = "") As DataTable
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            ' Instr with -1 finds the last '/'. Part1 is the text before it and Part2 is the text
            ' after it, converted with to_number so the numeric suffix sorts by value rather than
            ' as text.
            strSql = "SELECT SUBSTR(Bdc_No, 1, Instr(Bdc_No, '/',   -1, 1) -1) Part1, "
            strSql &= "  to_number(SUBSTR(Bdc_No, Instr(Bdc_No, '/', -1, 1) +1)) Part2, "
            strSql &= "  Bdc_No,bd_code "
            strSql = strSql & "  FROM BED WHERE BED.BDC_STATUS = 'Y' "
            If sNsCode.Trim.Length > 0 Then
                strSql = strSql & "  AND BED.NS_CODE = '" & Replace(sNsCode, "'", "''") & "' "
            End If
            If _filter.Trim.Length > 0 Then
                strSql &= _filter
            End If
            strSql &= "ORDER BY Part1, "
            strSql &= "  Part2"


            oCmd.CommandText = strSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            ' When a bed number has a non-numeric part after its last '/', to_number raises
            ' "invalid number". The same query is then rerun with Part2 left as text, so the list
            ' still loads but sorts by text ("10" before "9"). Any other error is logged and
            ' returns Nothing.
            If ex.Message.Contains("invalid number") Then
                strSql = "SELECT SUBSTR(Bdc_No, 1, Instr(Bdc_No, '/',   -1, 1) -1) Part1, "
                strSql &= "  SUBSTR(Bdc_No, Instr(Bdc_No, '/', -1, 1) +1) Part2, "
                strSql &= "  Bdc_No,bd_code "
                strSql = strSql & "  FROM BED WHERE BED.BDC_STATUS = 'Y' "
                If sNsCode.Trim.Length > 0 Then
                    strSql = strSql & "  AND BED.NS_CODE = '" & Replace(sNsCode, "'", "''") & "' "
                End If
                If _filter.Trim.Length > 0 Then
                    strSql &= _filter
                End If
                strSql &= "ORDER BY Part1, "
                strSql &= "  Part2"


                oCmd.CommandText = strSql
                Using dr As OleDbDataReader = oCmd.ExecuteReader
                    dt.Load(dr)
                End Using
                Return dt
            End If
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

#End Region


    ''' <summary>
    ''' For each form with feedback of type IpOp whose discharge (IP) or consultation (OP) day falls
    ''' within Fdate–Tdate, returns the form id, name and number of feedback records. An empty or
    ''' "..All.." form id or group code removes that condition.
    ''' </summary>
    Public Function GetPageCount(ByVal FrmTypeID As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal GrpCode As String, ByVal IpOp As String) As DataTable
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            strSql &= "SELECT DISTINCT ATest.fb_slno, "
            strSql &= "  ATest.fbc_formname, "
            strSql &= "  ATest.FORMCOUNT "
            strSql &= "FROM "
            ' The inner query counts PFBMASTER records per form within the date range and type.
            ' That count becomes FORMCOUNT. For example, three IP feedbacks on form 7 in range
            ' give FORMCOUNT 3.
            strSql &= "  (SELECT pfbmaster.FB_SLNO, "
            strSql &= "    Feedbackmaster.Fbc_Formname, "
            strSql &= "    COUNT(*) FORMCOUNT "
            strSql &= "  FROM pfbmaster, "
            strSql &= "    feedbackmaster "
            strSql &= "  WHERE Pfbmaster.Fb_Slno =Feedbackmaster.Fb_Slno "
            strSql &= "  AND TRUNC(DECODE(PFBMASTER.PFBTYPE,'I',PFBMASTER.DISC_DATE,'O',PFBMASTER.CONS_DATE)) >=  to_Date('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            strSql &= "  AND TRUNC(DECODE(PFBMASTER.PFBTYPE,'I',PFBMASTER.DISC_DATE,'O',PFBMASTER.CONS_DATE)) <=  to_Date('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            strSql &= "  AND PFBMASTER.PFBTYPE ='" & Replace(IpOp.ToString().Trim(), "'", "''") & "' "
            If Len(FrmTypeID.ToString().Trim()) > 0 AndAlso FrmTypeID.ToString().Trim() <> "..All.." Then
                strSql &= "  AND PFBMASTER.FB_SLNO ='" & Replace(FrmTypeID, "'", "''") & "' "
            End If
            strSql &= "  GROUP BY pfbmaster.FB_SLNO, "
            strSql &= "    Feedbackmaster.Fbc_Formname "
            strSql &= "  ) ATest, "
            ' Joining back to PFBMASTER and PFBDETL only decides which forms appear when a group
            ' is chosen: a form shows if any of its detail lines has that group. DISTINCT folds
            ' the many joined rows back to one per form, so FORMCOUNT is not narrowed by group.
            strSql &= "  PFBDETL , "
            strSql &= "  PFBMASTER "
            strSql &= "WHERE ATest.fb_slno    =PFBMASTER.fb_slno "
            strSql &= "AND PFBMASTER.pfb_slno =PFBDETL.pfb_slno "
            If Len(GrpCode.ToString().Trim()) > 0 AndAlso GrpCode.ToString().Trim() <> "..All.." Then
                strSql &= "AND Pfbdetl.Gr_Code    ='" & Replace(GrpCode, "'", "''") & "'"
            End If

            oCmd.CommandText = strSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Does the same as GetPageCount, but for a whole calendar year, 01/01 to 31/12 of Year
    ''' inclusive, on the truncated discharge or consultation date. Year is trimmed, has its quotes
    ''' doubled and is placed in the to_date literal, so it must be a four-digit year.
    ''' </summary>
    Public Function GetPageCountYear(ByVal FrmTypeID As String, ByVal Year As String, ByVal GrpCode As String, ByVal IpOp As String) As DataTable
        Dim dbBIMData As AppSettings = New AppSettings()
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            oConn.ConnectionString = dbBIMData.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            strSql &= "SELECT DISTINCT ATest.fb_slno, "
            strSql &= "  ATest.fbc_formname, "
            strSql &= "  ATest.FORMCOUNT "
            strSql &= "FROM "
            strSql &= "  (SELECT pfbmaster.FB_SLNO, "
            strSql &= "    Feedbackmaster.Fbc_Formname, "
            strSql &= "    COUNT(*) FORMCOUNT "
            strSql &= "  FROM pfbmaster, "
            strSql &= "    feedbackmaster "
            strSql &= "  WHERE Pfbmaster.Fb_Slno                                                               =Feedbackmaster.Fb_Slno "
            strSql &= "  AND TRUNC(DECODE(PFBMASTER.PFBTYPE,'I',PFBMASTER.DISC_DATE,'O',PFBMASTER.CONS_DATE)) >=  to_date('01/01/" & Replace(Year.Trim(), "'", "''") & "','dd/MM/yyyy') "
            strSql &= "  AND TRUNC(DECODE(PFBMASTER.PFBTYPE,'I',PFBMASTER.DISC_DATE,'O',PFBMASTER.CONS_DATE)) <=  to_date('31/12/" & Replace(Year.Trim(), "'", "''") & "','dd/MM/yyyy') "
            strSql &= "  AND PFBMASTER.PFBTYPE ='" & Replace(IpOp.ToString().Trim(), "'", "''") & "' "
            If Len(FrmTypeID.ToString().Trim()) > 0 AndAlso FrmTypeID.ToString().Trim() <> "..All.." Then
                strSql &= "  AND PFBMASTER.FB_SLNO ='" & Replace(FrmTypeID, "'", "''") & "' "
            End If
            strSql &= "  GROUP BY pfbmaster.FB_SLNO, "
            strSql &= "    Feedbackmaster.Fbc_Formname "
            strSql &= "  ) ATest, "
            strSql &= "  PFBDETL , "
            strSql &= "  PFBMASTER "
            strSql &= "WHERE ATest.fb_slno    =PFBMASTER.fb_slno "
            strSql &= "AND PFBMASTER.pfb_slno =PFBDETL.pfb_slno "
            If Len(GrpCode.ToString().Trim()) > 0 AndAlso GrpCode.ToString().Trim() <> "..All.." Then
                strSql &= "AND Pfbdetl.Gr_Code    ='" & Replace(GrpCode, "'", "''") & "'"
            End If

            oCmd.CommandText = strSql
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            dbBIMData.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

End Class
