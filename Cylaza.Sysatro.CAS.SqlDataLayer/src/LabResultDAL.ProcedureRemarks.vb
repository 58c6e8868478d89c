' Fetches each patient's procedure description and remarks by joining the procedure request master
' and detail rows with their bill and procedure description rows, narrowed by whichever filters
' are supplied. A single method builds the SQL, opens its own OLE DB connection, loads the rows
' into a DataTable and releases the connection.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.CoreComponents

Partial Public Class LabResultDAL

       ''' <summary>
       ''' An empty argument skips its filter, so three empty strings return every joined row. A
       ''' Nothing argument fails on Length, which is caught and returns Nothing.
       ''' </summary>
       Public Function GetProcedureremarks(ByVal BmcSlno As String, ByVal ptid As String, ByVal pdcode As String) As DataTable
           Dim appSetting As AppSettings = New AppSettings()
           Dim sqlConn As New OleDb.OleDbConnection()
           Dim sqlComm As New OleDb.OleDbCommand()
           Dim dt As New DataTable()
           Dim strSql As String = ""
           Dim groupid As String = ""
           Try
               sqlConn.ConnectionString = appSetting.GetConnectionString()
               sqlConn.Open()
               sqlComm.Connection = sqlConn
               strSql = "SELECT P1.PT_NO PATIENT, "
               strSql += "  P3.PDC_DESC TEST, "
               strSql += "  P2.REMARKS REMARKS "
               strSql += "FROM PATPROCDREQMST P1, "
               strSql += "  PATPROCDREQDET P2, "
               strSql += "  BILLMAST B1, "
               strSql += "  PRODESCRIPTION P3 "
               strSql += "WHERE P1.PR_SLNO=P2.PR_SLNO "
               strSql += "AND P1.BMC_SLNO =B1.BMC_SLNO "
               strSql += "AND P1.PT_NO    =B1.PT_NO "
               strSql += "AND P2.BMC_SLNO =B1.BMC_SLNO "
               strSql += "AND P3.PD_CODE  =P2.PD_CODE "
               ' OLE DB binds "?" markers by position, so values must be added in the same order
               ' their clauses are appended. For example, ptid "P1", pdcode "" and BmcSlno "B9"
               ' give two markers bound to P1 and then B9.
               If ptid.Length > 0 Then
                   strSql += " AND P1.PT_NO    =? "
                   sqlComm.Parameters.AddWithValue("?", ptid)
               End If
               If pdcode.Length > 0 Then
                   strSql += " AND P2.PD_CODE    =? "
                   sqlComm.Parameters.AddWithValue("?", pdcode)
               End If
               If BmcSlno.Length > 0 Then
                   strSql += " AND P2.BMC_SLNO    =? "
                   sqlComm.Parameters.AddWithValue("?", BmcSlno)
               End If
               sqlComm.CommandText = strSql
               ' Load reads every row before the reader is disposed.
               Using dr As OleDb.OleDbDataReader = sqlComm.ExecuteReader()
                   dt.Load(dr)
               End Using
               sqlConn.Close()
               Return dt
           Catch ex As Exception
               appSetting.SaveTextToFile("Method : " & _
                                           System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
                                           " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                           " , Exception: " & ex.Message & _
                                           " Exception Path : " & HttpContext.Current.Request.RawUrl & _
                                           " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
               ' Callers must tell this Nothing apart from an empty table, which means no matching
               ' rows.
               Return Nothing
           Finally
               ' Runs on every path, including after the early Return.
               sqlComm.Dispose()
               sqlConn.Dispose()
           End Try
       End Function

   End Class
