' Serves doctor tax settings, counts of a doctor's active sessions and leave rows, and
' laser-clinic lookups of treatment areas, side effects, configured medicines and medicines taken.
' The OleDb methods connect with GetConnectionString and bind positional "?" parameters. The
' Oracle methods use GetConnectionStringForFunc and put sClinicalUser directly in front of table
' names, reloading that shared field on each call. Each method opens its own connection and
' disposes it in Finally. On failure, table methods log and return Nothing, while count methods
' log and return 0.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.CommonUtilities
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class DoctorDAL

#Region "Variable Declaration"
#End Region

    ''' <summary>
    ''' Returns one row per DOCTOR_MULTI entry for the doctor and hospital, with its tax code,
    ''' description and sales percent; the inner join to TAX leaves out any entry whose DOC_TAXCODE
    ''' has no TAX row.
    ''' </summary>
    Public Function GetTaxSettingsForDoctor(ByVal _DoCode As String, ByVal _MhCode As String) As DataTable
        Dim appsetting As New AppSettings
        Dim rs As DataTable
        Dim cmd As OleDbCommand
        Dim con As OleDbConnection
        con = New OleDbConnection
        cmd = New OleDbCommand
        Dim sql As String = ""
        rs = New DataTable
        Try
            con.ConnectionString = appsetting.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' NVL makes a missing split percentage read as 0, and the alias keeps the column name
            ' DON_TAXSPLITPER for callers.
            sql = " SELECT DOCTOR_MULTI.DOC_TAXCODE,TAX.TXC_DESC,TAX.TXN_SALPER,NVL(DOCTOR_MULTI.DON_TAXSPLITPER,0)DON_TAXSPLITPER FROM DOCTOR_MULTI,TAX   "

            sql = sql & " WHERE DOCTOR_MULTI.DO_CODE=? AND DOCTOR_MULTI.MH_CODE=? "
            sql = sql & " AND TAX.TX_CODE=DOCTOR_MULTI.DOC_TAXCODE "
            cmd.CommandText = sql
            ' OleDb binds by position and ignores the names, so these adds must stay in the order
            ' of the "?" marks: doctor code first, then MH_CODE.
            cmd.Parameters.AddWithValue("?", If(_DoCode, ""))
            cmd.Parameters.AddWithValue("?", If(_MhCode, ""))
            Using reader As OleDbDataReader = cmd.ExecuteReader
                rs.Load(reader)
            End Using
            Return rs

        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts sessions with CSC_STATUS 'Y' that are linked to the doctor through DOCSESSION;
    ''' because of IN, a session linked more than once still counts once. A result of 0 can mean
    ''' either no sessions or a failed query.
    ''' </summary>
    Public Function DoctorSessionCount(Do_code As String) As Integer
        Dim appsetting As New AppSettings
        Dim cmd As OleDbCommand
        Dim con As OleDbConnection
        con = New OleDbConnection
        cmd = New OleDbCommand
        Dim CD As New ClassDbFunctions
        Dim delet As Integer = 0
        Dim Sql As String = ""
        Try
            con.ConnectionString = appsetting.GetConnectionString
            con.Open()
            cmd.Connection = con
            Sql = " SELECT COUNT(*) FROM CSESSION WHERE  CSC_STATUS='Y' AND CS_CODE IN (SELECT CS_CODE FROM DOCSESSION WHERE DO_CODE=?) "
            cmd.CommandText = Sql
            cmd.Parameters.AddWithValue("?", If(Do_code, ""))
            ' COUNT(*) always returns one row, so ExecuteScalar yields a number here, which CInt
            ' turns into an Integer.
            delet = CInt(cmd.ExecuteScalar)
            con.Close()
            Return delet

        Catch ex As Exception
            ' This log line does not read HttpContext and passes no exception object, so only the
            ' message text is written.
            appsetting.SaveTextToFile("Reference :DoctorSessionCount()" & ex.Message, Nothing, "", "")
            Return 0
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns how many DOCLEAVE rows the doctor has on the calendar day of RefeReqDate; a non-zero
    ''' result means at least one such row exists.
    ''' </summary>
    Public Function DoctorLeaveChecking(ByVal do_code As String, ByVal RefeReqDate As DateTime) As Integer
        Dim appsetting As New AppSettings
        Dim cmd As OleDbCommand
        Dim con As OleDbConnection
        con = New OleDbConnection
        cmd = New OleDbCommand
        Dim CD As New ClassDbFunctions
        Dim delet As Integer = 0
        Dim Sql As String = ""
        Try
            con.ConnectionString = appsetting.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' TRUNC drops the time of DO_DATE, and only the day of RefeReqDate is formatted, so a
            ' row stamped 14:30 matches a RefeReqDate of 09:00 on the same day. InvariantCulture
            ' keeps "/" so the text fits the mask.
            Sql = " SELECT COUNT(*) FROM DOCLEAVE WHERE DO_CODE=? AND TRUNC(DO_DATE) = TO_DATE ('" & RefeReqDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') "
            cmd.CommandText = Sql
            cmd.Parameters.AddWithValue("?", If(do_code, ""))
            delet = CInt(cmd.ExecuteScalar)
            con.Close()
            Return delet

        Catch ex As Exception
            appsetting.SaveTextToFile("Reference :DoctorLeaveChecking()" & ex.Message, Nothing, "", "")
            Return 0
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns LASERTREATMENT rows with LT_STATUS 'Y', sorted by description; these are the same
    ''' codes GetTreatmentDetails joins on.
    ''' </summary>
    Public Function GetLaserTreatment(Optional ByVal filter As String = "") As DataTable
        Dim appsetting As New AppSettings
        Dim rsTemp As DataTable
        Dim cmdTemp As OracleCommand
        Dim conTemp As OracleConnection
        conTemp = New OracleConnection
        cmdTemp = New OracleCommand
        Dim sSql As String = ""
        rsTemp = New DataTable
        Try
            conTemp.ConnectionString = appsetting.GetConnectionStringForFunc
            conTemp.Open()
            cmdTemp.Connection = conTemp
            sClinicalUser = appsetting.GetClinicalUser
            sSql = "SELECT LT_CODE, "
            sSql = sSql & "  LT_DESC "
            sSql = sSql & "FROM  " & sClinicalUser & "LASERTREATMENT "
            sSql = sSql & "WHERE LASERTREATMENT.LT_STATUS = 'Y' "
            ' The filter is pasted between the status condition and ORDER BY with no separator
            ' added, so it must be a complete fragment that starts with AND and ends with a space.
            ' Pass an empty string rather than Nothing, because Trim is called on it.
            If filter.Trim.Length > 0 Then
                sSql = sSql + filter
            End If
            sSql = sSql + "ORDER BY LT_DESC"
            cmdTemp.CommandText = sSql
            Using rdTemp As OracleDataReader = cmdTemp.ExecuteReader()
                rsTemp.Load(rdTemp)
            End Using
            Return rsTemp
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conTemp.Dispose()
            cmdTemp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as GetLaserTreatment but reads LASERSIDEEFFECT rows with LS_STATUS 'Y',
    ''' and the filter follows the same rules.
    ''' </summary>
    Public Function GetSideEffects(Optional ByVal filter As String = "") As DataTable
        Dim appsetting As New AppSettings
        Dim rsTemp As DataTable
        Dim cmdTemp As OracleCommand
        Dim conTemp As OracleConnection
        conTemp = New OracleConnection
        cmdTemp = New OracleCommand
        Dim sSql As String = ""
        rsTemp = New DataTable
        Try
            conTemp.ConnectionString = appsetting.GetConnectionStringForFunc
            conTemp.Open()
            cmdTemp.Connection = conTemp
            sClinicalUser = appsetting.GetClinicalUser
            sSql = "SELECT LS_CODE, "
            sSql = sSql & "  LS_DESC "
            sSql = sSql & "FROM  " & sClinicalUser & "LASERSIDEEFFECT "
            sSql = sSql & "WHERE LASERSIDEEFFECT.LS_STATUS = 'Y' "
            If filter.Trim.Length > 0 Then
                sSql = sSql + filter
            End If
            sSql = sSql + "ORDER BY LS_DESC"
            cmdTemp.CommandText = sSql
            Using rdTemp As OracleDataReader = cmdTemp.ExecuteReader()
                rsTemp.Load(rdTemp)
            End Using
            Return rsTemp
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conTemp.Dispose()
            cmdTemp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the medicines set up in LASERMEDSETTING for one doctor, joined to meddesc items with
    ''' ITC_STATUS 'Y' and sorted by item description. An omitted docode is bound as an empty
    ''' string, which Oracle treats as NULL, so it matches no rows.
    ''' </summary>
    Public Function GetPrevMedication(Optional ByVal docode As String = "") As DataTable
        Dim appsetting As New AppSettings
        Dim rsTemp As DataTable
        Dim cmdTemp As OracleCommand
        Dim conTemp As OracleConnection
        conTemp = New OracleConnection
        cmdTemp = New OracleCommand
        Dim sSql As String = ""
        rsTemp = New DataTable
        Try
            conTemp.ConnectionString = appsetting.GetConnectionStringForFunc
            conTemp.Open()
            cmdTemp.Connection = conTemp
            sClinicalUser = appsetting.GetClinicalUser
            sSql = "SELECT " & sClinicalUser & "LASERMEDSETTING.dp_code, "
            sSql = sSql & "  " & sClinicalUser & "LASERMEDSETTING.do_code, "
            sSql = sSql & "  " & sClinicalUser & "LASERMEDSETTING.sp_code, "
            sSql = sSql & "  meddesc.it_Code, "
            sSql = sSql & "  meddesc.itc_desc "
            sSql = sSql & "FROM meddesc, "
            sSql = sSql & " " & sClinicalUser & "LASERMEDSETTING "
            sSql = sSql & "WHERE meddesc.it_code  =" & sClinicalUser & "LASERMEDSETTING.it_code "
            sSql = sSql & "AND do_code            =:docode  "
            sSql = sSql & "AND meddesc.itc_status = 'Y' "
            sSql = sSql & "ORDER BY meddesc.itc_desc "

            cmdTemp.CommandText = sSql
            cmdTemp.Parameters.AddWithValue("docode", If(docode, ""))
            Using rdTemp As OracleDataReader = cmdTemp.ExecuteReader()
                rsTemp.Load(rdTemp)
            End Using
            Return rsTemp
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conTemp.Dispose()
            cmdTemp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the laserhremv_TAKENMED rows of one consultation. When opnkey is empty, the newest
    ''' key in OPPATIENTCONSULT for the patient, doctor, visit and hospital is used, as GetOpnKey
    ''' does. opnkey is read without a null check, so pass an empty string for that lookup.
    ''' </summary>
    Public Function GetMedicineTaken(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal visitno As String = "", Optional ByVal hocode As String = "", Optional ByVal opnkey As String = "") As DataTable
        Dim appsetting As New AppSettings
        Dim rsTemp, dtstatus As DataTable
        Dim cmdTemp As OracleCommand
        Dim conTemp As OracleConnection
        conTemp = New OracleConnection
        cmdTemp = New OracleCommand
        Dim sSql As String = ""
        rsTemp = New DataTable
        dtstatus = New DataTable
        Try
            conTemp.ConnectionString = appsetting.GetConnectionStringForFunc
            conTemp.Open()
            cmdTemp.Connection = conTemp
            sClinicalUser = appsetting.GetClinicalUser
            If opnkey.Length = 0 Then
                sSql = "SELECT MAX(OPN_KEY) OPN_KEY FROM " & sClinicalUser & "OPPATIENTCONSULT WHERE pt_no=:ptno and " & _
                  "DO_CODE=:docode  AND VSC_SLNO =:visitno and OPC_MHCODE=:hocode "
                cmdTemp.CommandText = sSql
                cmdTemp.Parameters.AddWithValue("ptno", If(ptno, ""))
                cmdTemp.Parameters.AddWithValue("docode", If(docode, ""))
                cmdTemp.Parameters.AddWithValue("visitno", If(visitno, ""))
                cmdTemp.Parameters.AddWithValue("hocode", If(hocode, ""))
                Using rdTemp As OracleDataReader = cmdTemp.ExecuteReader()
                    dtstatus.Load(rdTemp)
                End Using
                ' MAX with no GROUP BY always yields one row, so only a non-null OPN_KEY shows
                ' that a consultation was found.
                If dtstatus.Rows.Count > 0 Then
                    If Not IsDBNull(dtstatus.Rows(0)("OPN_KEY")) Then
                        sSql = "select * from " & sClinicalUser & "laserhremv_TAKENMED where OPN_KEY=:opnkey "
                        ' The four lookup parameters are still bound, so they are cleared and only
                        ' :opnkey goes to the second query.
                        cmdTemp.Parameters.Clear()
                        cmdTemp.Parameters.AddWithValue("opnkey", dtstatus.Rows(0)("OPN_KEY").ToString())
                    Else
                        ' With no key, the empty table is returned at once and the second query
                        ' never runs, whereas GetTreatmentDetails runs its query with a NULL key.
                        Return rsTemp
                    End If
                End If
            Else
                sSql = "select * from " & sClinicalUser & "laserhremv_TAKENMED where OPN_KEY=:opnkey "
                cmdTemp.Parameters.AddWithValue("opnkey", opnkey)
            End If

            ' CommandText is set only after the branch, so on the lookup path it replaces the MAX
            ' query with the taken-medicine query held in sSql.
            cmdTemp.CommandText = sSql
            Using rdTemp As OracleDataReader = cmdTemp.ExecuteReader()
                rsTemp.Load(rdTemp)
            End Using
            Return rsTemp
        Catch ex As Exception
            appsetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conTemp.Dispose()
            cmdTemp.Dispose()
        End Try
    End Function

End Class
