' Reads and writes lab portal user accounts, plus the lookup data their screens need. Each method
' opens its own OLE DB connection from AppSettings and disposes it in Finally. SaveLPUserDetails
' inserts or updates one LABPORTALUSER row inside a transaction, choosing the branch by whether
' LPN_SLNO is zero, and DeleteUser removes one row the same way. GetLPUsers and getCurrentUserData
' read rows back, the latter into a LabPortalUserDto. GetReferenceHospital, GetHospital and
' GetMenuData return active reference hospitals, central hospitals and menu entries as DataTables.
' Failures inside each Try are logged with the request URL and turned into False or Nothing rather
' than rethrown.
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web.HttpContext
Imports System.Net.Mail
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabPortalDAL

#Region "Save LP User Details"

    ''' <summary>
    ''' Function used to save the user ID information in the ET table when a user creates their account.
    ''' </summary>
    ''' <param name="_LPUser">Object which contains LP user details</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function SaveLPUserDetails(_LPUser As LabPortalUserDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim sSQL As String 'Variable to hold the SQL statement.
        Dim oscmd As OleDbCommand 'Command object used to execute the SQL statement.
        Dim sTrans As OleDbTransaction 'Transaction for executing the SQL statements.
        Dim oscon As New OleDbConnection 'Connection object.        
        Dim iActionType As Integer
        Dim sConsultantName As String
        oscmd = New OleDbCommand

        Dim LPNSlNo As Integer

        sSQL = ""
        'Get the connection string from the web.config file.
        oscon.ConnectionString = objAppSettings.GetConnectionString

        'Open the connection string.
        oscon.Open()

        oscmd.Connection = oscon
        ' Open and BeginTransaction run before the Try. If the connection string is bad or the
        ' database is unreachable, the exception goes to the caller instead of returning False.
        ' The Rollback in Catch relies on sTrans already existing.
        sTrans = oscon.BeginTransaction
        oscmd.Transaction = sTrans
        iActionType = 0

        Try


            ' A zero LPN_SLNO means a new account and takes the insert branch. Any other value is
            ' used as the key of an existing row, so a nonzero value that matches no row updates
            ' nothing, commits, and still returns True.
            If _LPUser.LPN_SLNO = 0 Then
                ' The exclusive table lock makes concurrent saves wait until this transaction
                ' commits or rolls back, so two callers cannot read the same MAX and produce the
                ' same serial. Oracle releases the lock only when the transaction ends.
                sSQL = "LOCK TABLE LABPORTALUSER IN EXCLUSIVE MODE"
                oscmd.CommandText = sSQL
                oscmd.ExecuteNonQuery()
                sSQL = "select NVL(MAX(LPN_SLNO),0) from LABPORTALUSER"
                oscmd.CommandText = sSQL
                ' The new serial is one above the current maximum. With existing serials 1, 2 and
                ' 41 the new row gets 42. On an empty table NVL turns the NULL MAX into 0, giving
                ' 1. Gaps left by deleted rows are never reused.
                LPNSlNo = oscmd.ExecuteScalar() + 1
                sSQL = "INSERT INTO LABPORTALUSER(LPN_SLNO , "
                sSQL = sSQL + "    LPC_Name , "
                sSQL = sSQL + "    LPC_password , "
                sSQL = sSQL + "    LPC_DisplayName, "
                sSQL = sSQL + "    LPC_Mobile, "
                sSQL = sSQL + "    LPC_Email , "
                sSQL = sSQL + "    LPC_UserType,"
                sSQL = sSQL + "    LPN_Active , "
                sSQL = sSQL + "    LPD_EDDate , "
                sSQL = sSQL + "    US_CODE, "
                sSQL = sSQL + "    RH_CODE, "
                sSQL = sSQL + "    MH_CODE, "
                sSQL = sSQL + "    LPC_DASHBOARD , "
                sSQL = sSQL + "    LPC_LABRESULT,"
                sSQL = sSQL + "    LPC_LABPRINT , "
                sSQL = sSQL + "    LPC_LABDUPLPRINT , "
                sSQL = sSQL + "    LPC_REPORTS) "
                sSQL = sSQL + "  VALUES ( "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                ' LPD_EDDate takes the database clock instead of a parameter, so this statement
                ' lists 17 columns but has only 16 ? markers.
                sSQL = sSQL + "sysdate, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?, "
                sSQL = sSQL + " ?) "
                ' OLE DB binds ? markers by position, not by name. The AddWithValue calls below
                ' must follow the column order above exactly, and adding or moving a column means
                ' moving its parameter to the same place. A Nothing string field is sent as an
                ' empty string.
                oscmd.Parameters.Clear()
                oscmd.Parameters.AddWithValue("?", LPNSlNo)
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_Name, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_password, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_DisplayName, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_Mobile, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_Email, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_UserType, ""))
                ' LPN_Active is bound as its string form rather than its native type, in both the
                ' insert and the update.
                oscmd.Parameters.AddWithValue("?", CStr(_LPUser.LPN_Active))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.US_CODE, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.RH_CODE, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.MhCode, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_DASHBOARD, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_LABRESULT, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_LABPRINT, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_LABDUPLPRINT, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_REPORTS, ""))
                oscmd.CommandText = sSQL
                oscmd.ExecuteNonQuery()
                sSQL = ""
            Else


                ' The update rewrites every column from the DTO, including password and permission
                ' flags, so a partly filled DTO overwrites the missing fields with empty strings.
                ' LPD_EDDate is refreshed to sysdate on every save.
                sSQL = "UPDATE LABPORTALUSER SET LPC_Name=? ,LPC_password=?,LPC_DisplayName=?,"
                sSQL = sSQL & "LPC_Mobile= ?,LPC_Email= ?,LPC_UserType=?,"
                sSQL = sSQL & "LPN_Active= ?,LPD_EDDate= sysdate,US_CODE=?,"
                sSQL = sSQL & "RH_CODE= ?,MH_CODE= ?,LPC_DASHBOARD= ?,LPC_LABRESULT=?,"
                sSQL = sSQL & "LPC_LABPRINT= ?,LPC_LABDUPLPRINT= ?,LPC_REPORTS=?"
                sSQL = sSQL & " WHERE LPN_SLNO=?"
                oscmd.Parameters.Clear()
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_Name, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_password, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_DisplayName, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_Mobile, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_Email, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_UserType, ""))
                oscmd.Parameters.AddWithValue("?", CStr(_LPUser.LPN_Active))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.US_CODE, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.RH_CODE, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.MhCode, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_DASHBOARD, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_LABRESULT, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_LABPRINT, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_LABDUPLPRINT, ""))
                oscmd.Parameters.AddWithValue("?", If(_LPUser.LPC_REPORTS, ""))
                ' The key is bound last because its marker in the WHERE clause follows all fifteen
                ' SET markers.
                oscmd.Parameters.AddWithValue("?", CStr(_LPUser.LPN_SLNO))
                oscmd.CommandText = sSQL
                oscmd.ExecuteNonQuery()
                sSQL = ""

            End If

            ' Commit also releases the table lock taken in the insert branch.
            sTrans.Commit()

            'And close the connection.
            oscon.Close()

            Return True

        Catch ex As Exception
            'Rollback the transaction if there was any error.
            sTrans.Rollback()

            'Save the error message to log file.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            'Return false if there is any error.
            Return False
        Finally
            oscmd.Dispose()
            oscon.Dispose()
        End Try
    End Function

#End Region

#Region "Get Reference Hospital"
    ''' <summary>
    ''' Return Reference hospital data.
    ''' </summary>
    ''' <param name="MHCode"></param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetReferenceHospital(Optional MHCode As String = "") As DataTable
        Dim sSQL As String = ""
        Dim dtRefHosp As New DataTable
        Dim objAppSettings As New AppSettings
        Dim oscon As New OleDbConnection 'Connection object.        
        Dim oscmd As New OleDbCommand
        Dim iCount As Integer
        Dim dbFunctions As New ClassDbFunctions

        Try

            'Get the connection string from the web.config file.
            oscon.ConnectionString = objAppSettings.GetConnectionString

            'Open the connection string.
            oscon.Open()

            oscmd.Connection = oscon

            sSQL = "SELECT RH_CODE ,RHC_DESC,RHC_ALIAS "
            sSQL = sSQL & " FROM REFHOSP"
            sSQL = sSQL & " where RHC_STATUS='Y'"
            ' MHCode is compared against RH_CODE. An empty value lists every active reference
            ' hospital. A Nothing value throws at Length, and the method then returns Nothing.
            If MHCode.Length > 0 Then
                sSQL = sSQL & " and RH_CODE=?"
                oscmd.Parameters.AddWithValue("?", MHCode)
            End If
            ' ORDER BY is appended after the optional filter so the AND condition stays inside the
            ' WHERE clause.
            sSQL = sSQL & " ORDER BY RHC_DESC "

            oscmd.CommandText = sSQL

            Using dr As OleDbDataReader = oscmd.ExecuteReader
                dtRefHosp.Load(dr)
            End Using

            ' A code with no active match gives an empty table, not Nothing. Nothing is returned
            ' only when the query failed.
            Return dtRefHosp
        Catch ex As Exception
            ' Logging reads HttpContext.Current.Request, so this handler assumes it runs inside a
            ' web request. The same pattern is used in every Catch in this class.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oscmd.Dispose()
            oscon.Dispose()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Return only central hospital data.
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Function GetHospital() As DataTable
        Dim sSQL As String = ""
        Dim dtRefHosp As New DataTable
        Dim objAppSettings As New AppSettings
        Dim oscon As New OleDbConnection 'Connection object.        
        Dim oscmd As New OleDbCommand
        Dim iCount As Integer
        Dim dbFunctions As New ClassDbFunctions

        Try

            'Get the connection string from the web.config file.
            oscon.ConnectionString = objAppSettings.GetConnectionString

            'Open the connection string.
            oscon.Open()

            oscmd.Connection = oscon

            sSQL = "SELECT MH_CODE ,MHC_DESC,MHC_ALIAS "
            sSQL = sSQL & " FROM MULTIHOSPITAL"
            ' Only rows with MHC_STATUS 'Y' are returned. There is no ORDER BY, so row order is
            ' whatever the database yields.
            sSQL = sSQL & " where MHC_STATUS='Y' "

            oscmd.CommandText = sSQL

            Using dr As OleDbDataReader = oscmd.ExecuteReader
                dtRefHosp.Load(dr)
            End Using

            Return dtRefHosp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oscmd.Dispose()
            oscon.Dispose()
        End Try

    End Function

#Region "Get LP User Details for update"

    ''' <summary>
    ''' This procedure used to Get Lab portal user data  for get ALL users or specific user according to slNo
    ''' </summary>
    ''' <param name="lpnSlNo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLPUsers(Optional ByVal lpnSlNo As String = "", Optional filter As String = "") As DataTable
        Dim sSQL As String = ""
        Dim dtLPUser As New DataTable
        Dim objAppSettings As New AppSettings
        Dim oscon As New OleDbConnection 'Connection object.        
        Dim oscmd As New OleDbCommand
        Dim iCount As Integer
        Dim dbFunctions As New ClassDbFunctions

        Try

            'Get the connection string from the web.config file.
            oscon.ConnectionString = objAppSettings.GetConnectionString

            'Open the connection string.
            oscon.Open()

            oscmd.Connection = oscon

            ' The raw user type code is kept as column type, while LPC_USERTYPE is replaced by a
            ' readable label below.
            sSQL = "SELECT LABPORTALUSER.LPN_SLNO ,LABPORTALUSER.LPC_USERTYPE type,MH_CODE, "
            ' DECODE maps NRU, ADM and SUP to labels. Any other code, or NULL, yields NULL, so
            ' such a row shows a blank label while type still holds the code.
            sSQL = sSQL & "  DECODE (NVL (LABPORTALUSER.LPC_USERTYPE, ''), 'NRU', 'Normal User', 'ADM', 'Admin User', 'SUP', 'Super User') LPC_USERTYPE, "
            sSQL = sSQL & "  LABPORTALUSER.LPC_NAME,LABPORTALUSER.LPN_ACTIVE,LABPORTALUSER.LPC_PASSWORD, "
            sSQL = sSQL & "  LABPORTALUSER.LPC_DISPLAYNAME,LABPORTALUSER.LPC_MOBILE,LABPORTALUSER.LPC_EMAIL,LABPORTALUSER.RH_CODE, "
            sSQL = sSQL & "  LABPORTALUSER.LPC_DASHBOARD,LABPORTALUSER.LPC_LABRESULT,LABPORTALUSER.LPC_LABPRINT, "
            ' RefHospitalName comes from a scalar subquery. A user whose RH_CODE has no REFHOSP
            ' row gets NULL here instead of being dropped from the result.
            sSQL = sSQL & "  LABPORTALUSER.LPC_LABDUPLPRINT,LABPORTALUSER.LPC_REPORTS,(select Rhc_desc from REFHOSP where rh_code= LABPORTALUSER.RH_CODE) RefHospitalName "
            sSQL = sSQL & " FROM LABPORTALUSER"

            ' Trim makes a blank or whitespace-only key mean all users. A Nothing key throws at
            ' Trim, and the method returns Nothing.
            If Len(lpnSlNo.Trim) > 0 Then
                sSQL = sSQL & " WHERE LABPORTALUSER.LPN_SLNO=?"
                oscmd.Parameters.AddWithValue("?", lpnSlNo)
            End If

            ' filter is appended verbatim after the optional WHERE, so the caller supplies the
            ' joining keyword. It must begin with WHERE when lpnSlNo is blank and with AND when it
            ' is not, and it may carry its own ORDER BY.
            If Len(filter.Trim) > 0 Then
                sSQL = sSQL & filter
            End If

            oscmd.CommandText = sSQL

            Using dr As OleDbDataReader = oscmd.ExecuteReader
                dtLPUser.Load(dr)
            End Using

            Return dtLPUser
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oscmd.Dispose()
            oscon.Dispose()
        End Try

    End Function

#End Region

#Region "Delete User"
    ''' <summary>
    ''' This will delete the user based on LPN_SLNO
    ''' </summary>
    ''' <param name="LpnSlNo"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function DeleteUser(ByVal lpnSlNo As String) As Boolean

        Dim objAppSettings As New AppSettings
        Dim sTrans As OleDbTransaction 'Transaction for executing the SQL statements.
        Dim oscon As New OleDbConnection 'Connection object.
        Dim oscmd As New OleDbCommand 'Command object.
        Dim iCount As Integer 'Index for the loop.
        Dim sSQL As String = ""

        'Get the connection string from the web.config file.
        oscon.ConnectionString = objAppSettings.GetConnectionString

        'Open the connection string.
        oscon.Open()

        oscmd.Connection = oscon
        ' As in SaveLPUserDetails, the connection and transaction are set up before the Try, so a
        ' failed Open throws to the caller instead of returning False.
        sTrans = oscon.BeginTransaction
        oscmd.Transaction = sTrans
        'For deletion of the data. 
        Try

            ' Deletion is keyed on LPN_SLNO alone. A key that matches no row deletes nothing,
            ' commits, and still returns True.
            sSQL = "DELETE FROM LABPORTALUSER WHERE LABPORTALUSER.LPN_SLNO=?"

            'Execute this.
            oscmd.CommandText = sSQL
            ' A Nothing key is bound as an empty string rather than failing before the statement
            ' runs.
            oscmd.Parameters.AddWithValue("?", If(lpnSlNo, ""))
            oscmd.ExecuteNonQuery()

            'Commit this transaction.
            sTrans.Commit()

            'And close the connection.
            oscon.Close()

            'Return true to show success.
            Return True

        Catch ex As Exception
            'Rollback the transaction if there was any error.
            sTrans.Rollback()

            'Save the error message to log file.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            'Return false if there is any error.
            Return False
        Finally
            oscmd.Dispose()
            oscon.Dispose()
        End Try

    End Function
#End Region

#Region "getCurrentUserData"

    ''' <summary>
    ''' Looks up one LABPORTALUSER row whose LPN_SLNO equals uscode and copies it into a new
    ''' LabPortalUserDto. If no row matches, the fresh DTO comes back with its default values rather
    ''' than Nothing. Nothing is returned only after an error.
    ''' </summary>
    Public Function getCurrentUserData(uscode As String) As LabPortalUserDto
        Dim sSQL As String = ""
        Dim objLPUser As New LabPortalUserDto
        Dim objAppSettings As New AppSettings
        Dim oscon As New OleDbConnection 'Connection object.        
        Dim oscmd As New OleDbCommand
        Dim iCount As Integer
        Dim dbFunctions As New ClassDbFunctions

        Try

            'Get the connection string from the web.config file.
            oscon.ConnectionString = objAppSettings.GetConnectionString

            'Open the connection string.
            oscon.Open()

            oscmd.Connection = oscon

            ' The reader below fetches by ordinal, LPN_SLNO at 0 through LPC_password at 15, so
            ' this column order must not change without changing every index there. The vbTab
            ' pieces only add whitespace to the SQL.
            sSQL = " select LPN_SLNO, "
            sSQL = sSQL & " LPC_Name "
            sSQL = sSQL & ",LPC_DisplayName   "
            sSQL = sSQL & ",LPC_Mobile        "
            sSQL = sSQL & ",LPC_Email         "
            sSQL = sSQL & ",LPC_UserType      "
            sSQL = sSQL & ",LPN_Active        "
            sSQL = sSQL & ",LPD_EDDate        "
            sSQL = sSQL & ",US_CODE           "
            sSQL = sSQL & ",RH_CODE  " & vbTab & vbTab & vbTab
            ' NVL already turns NULL permission flags into 'N' in SQL, so the IsDBNull fallbacks
            ' for ordinals 10 to 14 repeat that same default on the client.
            sSQL = sSQL & ", NVL(LPC_DASHBOARD,'N') LPC_DASHBOARD " & vbTab & vbTab
            sSQL = sSQL & ",NVL(LPC_LABRESULT " & vbTab & ",'N') LPC_LABRESULT" & vbTab
            sSQL = sSQL & ",NVL(LPC_LABPRINT    ,'N') LPC_LABPRINT  "
            sSQL = sSQL & ",NVL(LPC_LABDUPLPRINT,'N') LPC_LABDUPLPRINT "
            sSQL = sSQL & ",NVL(LPC_REPORTS,'N') LPC_REPORTS,LPC_password "
            sSQL = sSQL & " FROM LABPORTALUSER Where  LPN_SLNO =? "

            oscmd.CommandText = sSQL
            oscmd.Parameters.AddWithValue("?", If(uscode, ""))

            Using dr As OleDbDataReader = oscmd.ExecuteReader
                ' Each row read overwrites the same DTO, so if several rows matched, the last one
                ' read wins.
                While dr.Read
                    objLPUser.LPN_SLNO = dr.GetValue(0)

                    If dr.IsDBNull(1) = False Then
                        objLPUser.LPC_Name = dr.GetString(1)
                    Else
                        objLPUser.LPC_Name = ""
                    End If

                    If dr.IsDBNull(2) = False Then
                        objLPUser.LPC_DisplayName = dr.GetString(2)
                    Else
                        objLPUser.LPC_DisplayName = ""
                    End If

                    If dr.IsDBNull(3) = False Then
                        objLPUser.LPC_Mobile = dr.GetValue(3)
                    Else
                        objLPUser.LPC_Mobile = ""
                    End If

                    If dr.IsDBNull(4) = False Then
                        objLPUser.LPC_Email = dr.GetValue(4)
                    Else
                        objLPUser.LPC_Email = ""
                    End If


                    If dr.IsDBNull(5) = False Then
                        objLPUser.LPC_UserType = dr.GetValue(5)
                    Else
                        objLPUser.LPC_UserType = ""
                    End If

                    If dr.IsDBNull(6) = False Then
                        objLPUser.LPN_Active = dr.GetValue(6)
                    Else
                        ' A NULL active flag is read as "1", while other NULL text columns,
                        ' including the date, become empty strings.
                        objLPUser.LPN_Active = "1"
                    End If

                    If dr.IsDBNull(7) = False Then
                        objLPUser.LPD_EDDate = dr.GetValue(7)
                    Else
                        objLPUser.LPD_EDDate = ""
                    End If

                    If dr.IsDBNull(8) = False Then
                        objLPUser.US_CODE = dr.GetValue(8)
                    Else
                        objLPUser.US_CODE = ""
                    End If

                    If dr.IsDBNull(9) = False Then
                        objLPUser.RH_CODE = dr.GetValue(9)
                    Else
                        objLPUser.RH_CODE = ""
                    End If

                    If dr.IsDBNull(10) = False Then
                        objLPUser.LPC_DASHBOARD = dr.GetValue(10)
                    Else
                        objLPUser.LPC_DASHBOARD = "N"
                    End If

                    If dr.IsDBNull(11) = False Then
                        objLPUser.LPC_LABRESULT = dr.GetValue(11)
                    Else
                        objLPUser.LPC_LABRESULT = "N"
                    End If
                    If dr.IsDBNull(12) = False Then
                        objLPUser.LPC_LABPRINT = dr.GetValue(12)
                    Else
                        objLPUser.LPC_LABPRINT = "N"
                    End If
                    If dr.IsDBNull(13) = False Then
                        objLPUser.LPC_LABDUPLPRINT = dr.GetValue(13)
                    Else
                        objLPUser.LPC_LABDUPLPRINT = "N"
                    End If
                    If dr.IsDBNull(14) = False Then
                        objLPUser.LPC_REPORTS = dr.GetValue(14)
                    Else
                        objLPUser.LPC_REPORTS = "N"
                    End If
                    objLPUser.LPC_password = dr.GetValue(15)

                End While
            End Using
            oscon.Close()
            Return objLPUser
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oscmd.Dispose()
            oscon.Dispose()
        End Try

    End Function

#End Region
#Region "Get Menu"

    ''' <summary>
    ''' Builds menu rows for one module. ReportType is a comma-separated list of ENTRY_REPORT
    ''' values. When MenuType is not blank, it restricts the submenu CMENU_TYPE. A Nothing MenuType
    ''' throws at Trim, and the method returns Nothing.
    ''' </summary>
    Public Function GetMenuData(ByVal sModule As String, ReportType As String, MenuType As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oscon As New OleDbConnection 'Connection object.
        Dim oscmd As New OleDbCommand 'Command object.

        Dim sSQL As String = ""
        Dim strCentalHosp As String = ""

        Dim sMenuSelectSQL As String = ""

        Dim osDataRead As OleDbDataReader

        Dim dtMenu As New DataTable

        Try

            oscon.ConnectionString = objAppSettings.GetConnectionString

            oscon.Open()
            oscmd.Connection = oscon
            ' Commas become the "','" separator that the Split below uses. For example, "R,E"
            ' becomes R','E and then the two values R and E, each bound as its own parameter.
            ReportType = ReportType.Replace(",", "','")
            sSQL = "Select NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL FROM HOSPITAL "

            oscmd.CommandText = sSQL
            strCentalHosp = oscmd.ExecuteScalar


            sMenuSelectSQL = " Select * From ( "
            sMenuSelectSQL = sMenuSelectSQL & " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,"
            ' ReportCode is the constant -1 on every row, and a missing URL becomes a single
            ' space, so MenuURL is never NULL.
            sMenuSelectSQL = sMenuSelectSQL & " NVL(A.CMENU_URL,' ') MenuURL, b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode,NVL(CMENU_UNIQUEID,'') CMENU_UNIQUEID "
            sMenuSelectSQL = sMenuSelectSQL & " From WebMenu A,submenu B where A.CMODULE=B.CMODULE   "

            ' This optional marker comes first among the ? markers, so its parameter must be added
            ' before the module and report-type parameters below.
            If MenuType.Trim.Length > 0 Then
                sMenuSelectSQL = sMenuSelectSQL & " AND B.CMENU_TYPE=? "
                oscmd.Parameters.AddWithValue("?", MenuType.Trim)
            End If

            ' An empty ReportType splits into one empty item, which gives one ? bound to an empty
            ' string. A Nothing ReportType fails at Replace above, and the method returns Nothing.
            Dim reportTypes() As String = ReportType.Split(New String() {"','"}, StringSplitOptions.None)
            ' One ? is generated per report type. The closing ')' after the IN list also ends the
            ' inner select opened by "Select * From (".
            sMenuSelectSQL = sMenuSelectSQL & " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE=? AND B.ENTRY_REPORT in (" & String.Join(",", Enumerable.Repeat("?", reportTypes.Length)) & ")) "
            oscmd.Parameters.AddWithValue("?", If(sModule, ""))
            For Each reportTypeItem As String In reportTypes
                oscmd.Parameters.AddWithValue("?", reportTypeItem)
            Next

            ' The outer query sorts by the MenuOrder alias, which is item order only.
            ' MenuGroupOrder is returned but not sorted on, so a caller that wants rows grouped
            ' must sort further.
            sMenuSelectSQL = sMenuSelectSQL & " order by Menuorder "

            oscmd.CommandText = sMenuSelectSQL

            osDataRead = oscmd.ExecuteReader()

            Using osDataRead
                dtMenu.Load(osDataRead)
            End Using
            oscon.Close()

            Return dtMenu

        Catch ex As Exception
            'Save the error message to log file.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            'Return error.            
            Return Nothing
        Finally
            oscmd.Dispose()
            oscon.Dispose()
        End Try
    End Function

#End Region

End Class
