' Reads physician assessment records from an OLE DB database into DataTables. Each function opens
' its own connection from AppSettings, prefixes the table names with the clinical user string,
' appends an optional caller-supplied SQL condition and loads the whole result. On any exception
' it logs the method, message and request URL, then returns Nothing instead of throwing. One query
' joins master rows to their detail rows, and the other reads master rows alone.
Option Explicit On
Imports System.Data.OleDb
Public Class PhysicianAssesmentDAL

    ''' <summary>
    ''' Reset from AppSettings at the start of each query before it is used, so no value carries
    ''' over between calls.
    ''' </summary>
    Dim sClinicalUser As String = ""

    Public Function GetPhysicianAssessment(Optional ByVal sFilter As String = "") As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim ObjAppSettings As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            con.ConnectionString = ObjAppSettings.GetConnectionString()
            con.Open()
            sClinicalUser = ObjAppSettings.GetClinicalUser
            cmd.Connection = con
            sSql = " SELECT "
            sSql += "   PM.OPN_KEY,"
            sSql += "   PM.PT_NO,"
            sSql += "   PM.DO_CODE,"
            sSql += "   PM.ERC_EXAMTIME,"
            sSql += "   PM.ERC_OTHCADRISK,"
            sSql += "   PM.ERC_ECG,"
            sSql += "   PM.ERC_ECGINTERPRETATION,"
            sSql += "   PM.ERC_XRAY,"
            sSql += "   PM.ERC_XRAYINTERPRETATION,"
            sSql += "   PM.ERC_LABOTHER,"

            sSql += "   PD.EDN_SLNO,"
            sSql += "   PD.EDC_DESC,"
            sSql += "   PD.EDN_TYPE,PD.ERC_REMARKS ,"
            ' DECODE turns Y and N into the strings 'true' and 'false'; any other value, including
            ' null, comes back null.
            sSql += "   decode(PD.EDC_CHECKED,'Y','true','N','false') as normal ,"
            sSql += "   PD.ERC_USCODE "
            sSql += " FROM "
            ' The clinical user string is joined straight onto the table name, so it must already
            ' hold any separator the name needs.
            sSql += "   " & sClinicalUser & "ER_PHYASSMAST PM ,"
            sSql += "   " & sClinicalUser & "ER_PHYASSDETL PD"
            sSql += " WHERE "
            sSql += "   PM.OPN_KEY=PD.OPN_KEY"
            ' The filter is raw SQL placed after the join with AND and may use the PM and PD
            ' aliases; for example PM.PT_NO='5' gives "PM.OPN_KEY=PD.OPN_KEY and PM.PT_NO='5'".
            If (sFilter.Trim.Length > 0) Then
                sSql += " and " & sFilter.Trim
            End If
            ' Sorting by key and then serial number keeps each assessment's detail lines together
            ' and in order.
            sSql += "   ORDER BY  PM.OPN_KEY,PD.EDN_SLNO ASC "


            cmd.CommandText = sSql
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            Return dt
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            ' Callers must test for Nothing, because a failed query returns Nothing rather than an
            ' empty table.
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and connection are released on
            ' success and on failure.
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    Public Function GetPhysicianAssesMaster(Optional ByVal sFilter As String = "") As DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim ObjAppSettings As New AppSettings
        Dim sSql As String = ""
        Dim dt As New DataTable
        Try
            con.ConnectionString = ObjAppSettings.GetConnectionString()
            con.Open()
            sClinicalUser = ObjAppSettings.GetClinicalUser
            cmd.Connection = con
            sSql = " SELECT "
            sSql += "   PM.OPN_KEY,"
            sSql += "   PM.PT_NO,"
            sSql += "   PM.DO_CODE,"
            sSql += "   PM.ERC_EXAMTIME,"
            sSql += "   PM.ERC_OTHCADRISK,"
            sSql += "   PM.ERC_ECG,"
            sSql += "   PM.ERC_ECGINTERPRETATION,"
            sSql += "   PM.ERC_XRAY,"
            sSql += "   PM.ERC_XRAYINTERPRETATION,"
            sSql += "   PM.ERC_LABOTHER "
            sSql += " FROM "
            sSql += "   " & sClinicalUser & "ER_PHYASSMAST PM "
            ' Here the filter follows WHERE directly, so it must not begin with AND and can only
            ' use the PM alias.
            If (sFilter.Trim.Length > 0) Then
                sSql += " WHERE "
                sSql += "" & sFilter.Trim & ""
            End If
            sSql += "   ORDER BY  PM.OPN_KEY"

            cmd.CommandText = sSql
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            Return dt
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
