' Reads small lookup lists for operation notes (wound closure methods, suture materials,
' non-cardiology implants, active post-operative recovery states and active room types) from the
' database into DataTables. Every method follows the same pattern: open an OLE DB connection from
' the configured connection string, build a SELECT sorted by its description column, load the
' reader into a table, and dispose the command and connection in Finally. Four of the queries put
' the table name after the shared sClinicalUser field, which each call refreshes from the
' configuration first. On any exception the method logs and returns Nothing instead of throwing.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO

Imports FentaVo.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class OperationNotesDAL

#Region " Variable Inizialisation "
#End Region

#Region " Get Wound Closure Master "
    ''' <summary>
    ''' Gets Wound Closure Master Details
    ''' </summary>
    Public Function GetWoundClosureMaster(Optional ByVal SqlStr As String = "") As DataTable

        ' A fresh settings object per call supplies the connection string, the table prefix and
        ' the error log writer.
        Dim oDBConfig As New AppSettings
        Dim oCmd As OleDb.OleDbCommand
        Dim oConn As OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim DT As New DataTable

        oCmd = New OleDb.OleDbCommand
        oConn = New OleDb.OleDbConnection

        ' Failures in opening the connection, building the query or reading the rows all land in
        ' the Catch below.
        Try
            oConn.ConnectionString = oDBConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' sClinicalUser is shared class state, so it is reassigned here before use. That keeps
            ' the prefix current even if another method or configuration changed it.
            sClinicalUser = oDBConfig.GetClinicalUser
            ' The prefix is joined straight onto the table name with no separator, so any schema
            ' qualifier in the configured value must carry its own trailing dot.
            strSQL = "Select WO_CODE, WO_DESC from " & sClinicalUser & "WOUNDCLOSURE "
            ' SqlStr goes in verbatim after the table name, so it must start with its own WHERE.
            ' For example, " where WO_CODE='A'" yields "...WOUNDCLOSURE  where WO_CODE='A' order
            ' by WO_DESC ".
            If SqlStr <> "" Then
                strSQL = strSQL & SqlStr
            End If
            ' The ORDER BY is always appended last, so SqlStr must not contain its own ORDER BY.
            strSQL = strSQL & " order by WO_DESC "

            oCmd.CommandText = strSQL
            ' Load consumes the whole reader before Using closes it, so the returned table does
            ' not depend on the open connection.
            Using oRdr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                DT.Load(oRdr)
            End Using
            ' Returning inside Try still runs the Finally block, so the connection is released
            ' before the caller gets the table.
            Return DT
        Catch ex As Exception
            ' Building the log message reads HttpContext.Current.Request.RawUrl, so this handler
            ' expects to run during an HTTP request.
            oDBConfig.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on failure and must test for it
            ' before binding or iterating.
            Return Nothing
        Finally
            ' Disposal runs on success and on failure, and it also closes the connection opened
            ' above.
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
#End Region

#Region " Get Stutures Material Master "
    ''' <summary>
    ''' Gets Stutures Material Master Details
    ''' </summary>
    Public Function GetStutureMaterial(Optional ByVal SqlStr As String = "") As DataTable

        Dim oDBConfig As New AppSettings
        Dim oCmd As OleDb.OleDbCommand
        Dim oConn As OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim DT As New DataTable

        oCmd = New OleDb.OleDbCommand
        oConn = New OleDb.OleDbConnection

        Try
            oConn.ConnectionString = oDBConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = oDBConfig.GetClinicalUser
            strSQL = "Select sm_code, sm_DESC from " & sClinicalUser & "suturmat "
            ' Same rule as the wound closure query: a non-empty SqlStr must begin with its own
            ' WHERE clause.
            If SqlStr <> "" Then
                strSQL = strSQL & SqlStr
            End If
            strSQL = strSQL & " order by sm_DESC "

            oCmd.CommandText = strSQL
            Using oRdr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                DT.Load(oRdr)
            End Using
            Return DT
        Catch ex As Exception
            oDBConfig.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
#End Region

#Region " Get Implants Master "
    ''' <summary>
    ''' Gets Implants Master Details
    ''' </summary>
    Public Function GetImplants(Optional ByVal SqlStr As String = "") As DataTable

        Dim oDBConfig As New AppSettings
        Dim oCmd As OleDb.OleDbCommand
        Dim oConn As OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim DT As New DataTable

        oCmd = New OleDb.OleDbCommand
        oConn = New OleDb.OleDbConnection

        Try
            oConn.ConnectionString = oDBConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = oDBConfig.GetClinicalUser
            ' This query already has a WHERE that keeps only rows with CARDIOLOGY = 'N'. Any
            ' SqlStr must therefore continue that clause, for example " and implant_CODE='X'", not
            ' start a new WHERE.
            strSQL = "Select implant_CODE, implant_DESC from " & sClinicalUser & "implantmast  where CARDIOLOGY='N' "
            If SqlStr <> "" Then
                strSQL = strSQL & SqlStr
            End If
            strSQL = strSQL & " order by implant_DESC "

            oCmd.CommandText = strSQL
            Using oRdr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                DT.Load(oRdr)
            End Using
            Return DT
        Catch ex As Exception
            oDBConfig.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
#End Region

#Region " Get Post Operative Recovery Details "

    ''' <summary>
    ''' Gets Post Operative Recovery Details
    ''' </summary>
    Public Function GetPostOperativeRecovery() As DataTable

        Dim o_Dt As New DataTable
        Dim oDBConfig As New AppSettings
        Dim oCmd As OleDb.OleDbCommand
        Dim oConn As OleDb.OleDbConnection
        Dim strSQL As String = ""
        oCmd = New OleDb.OleDbCommand
        oConn = New OleDb.OleDbConnection
        Try
            oConn.ConnectionString = oDBConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sClinicalUser = oDBConfig.GetClinicalUser
            ' There is no filter parameter here. Only rows with RECOVER_STATUS 'Y' are returned,
            ' sorted by RECOVER_DESC.
            strSQL = "Select RECOVER_CODE, RECOVER_DESC from " & sClinicalUser & "POSTOPRECOVER where RECOVER_STATUS = 'Y' order by RECOVER_DESC"

            oCmd.CommandText = strSQL
            Using oRdr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                o_Dt.Load(oRdr)
            End Using
            Return o_Dt
        Catch ex As Exception
            ' As in the other methods, the error is written to the log and Nothing is returned.
            oDBConfig.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
#End Region

#Region " Gets Room Type Details "

    ''' <summary>
    ''' Gets Room Type Details
    ''' </summary>
    Public Function GetRoomType() As DataTable

        Dim o_Dt As New DataTable
        Dim oDBConfig As New AppSettings
        Dim oCmd As OleDb.OleDbCommand
        Dim oConn As OleDb.OleDbConnection
        Dim strSQL As String = ""
        oCmd = New OleDb.OleDbCommand
        oConn = New OleDb.OleDbConnection
        Try
            oConn.ConnectionString = oDBConfig.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' Unlike the other queries, ROOMTYPE gets no sClinicalUser prefix. Its columns come
            ' back description first (RTC_DESC, then RT_CODE), and only rows with RTC_STATUS 'Y'
            ' are returned.
            strSQL = "select RTC_DESC,RT_CODE from ROOMTYPE where RTC_STATUS='Y' order by RTC_DESC"
            oCmd.CommandText = strSQL
            Using oRdr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                o_Dt.Load(oRdr)
            End Using
            Return o_Dt
        Catch ex As Exception
            ' The log message names the declaring type and this method through reflection, so the
            ' entry identifies where it came from.
            oDBConfig.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function
#End Region

End Class
