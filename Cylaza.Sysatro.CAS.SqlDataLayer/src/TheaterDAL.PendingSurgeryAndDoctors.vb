' Provides three read-only lookups for the theater module: a pending surgery request's details,
' the active doctors for a code, and the active wound levels. Each method works on its own: it
' opens an OleDb connection from the AppSettings connection string, builds the SQL text, loads a
' data reader into a new DataTable and returns it. On any exception the method logs through
' SaveTextToFile and returns Nothing, so callers must tell Nothing apart from an empty table.
' Placeholders are bound by position, so the order of the AddWithValue calls must match the order
' of the "?" marks in the final text.
#Region " Imports "

Imports System.Data.OleDb
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core
Imports FentaVo.Sysatro.CAS.Core.Common

#End Region

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Returns the surgery request rows whose SR_SLNOUQ equals the trimmed argument and whose
    ''' status is 'A' or 'R', newest surgery date first. A Nothing argument makes Trim throw inside
    ''' the Try, so the method logs the error and returns Nothing.
    ''' </summary>
    Public Function GetSurgeryDetailsFromPendingList(ByVal UniqSrSlno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim myConnection As New OleDb.OleDbConnection
        Dim myCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable

        Dim strQuery As String = ""
        Try
            myConnection.ConnectionString = objAppSettings.GetConnectionString
            myConnection.Open()
            myCommand.Connection = myConnection

            strQuery = "              SELECT RQ_DATE,"
            strQuery = strQuery & "            RQ_DOCODE,"
            strQuery = strQuery & "            patsurreqmast.SR_CODE,"
            strQuery = strQuery & "            RQ_SURDATE,"
            strQuery = strQuery & "            SRC_PRIORITY,"
            strQuery = strQuery & "            SRC_DOCODE1,"
            strQuery = strQuery & "            SRC_DOCODE2,"
            strQuery = strQuery & "            SRC_DOCODE3,"
            strQuery = strQuery & "            SRC_DOCODE4,"
            strQuery = strQuery & "            SRC_DOCODE5,"
            strQuery = strQuery & "            ANC_DOCODE1,"
            strQuery = strQuery & "            ANC_DOCODE2,"
            strQuery = strQuery & "            SR_SLNO,"
            ' Adds a column named sel that carries no table data, so the result table already has
            ' that column.
            strQuery = strQuery & "                   '' sel,"
            strQuery = strQuery & "            src_srubnsslno,"
            strQuery = strQuery & "            src_circnsslno,"
            ' The correlated subquery looks up the requesting doctor's name for each row; when no
            ' doctor matches, DOC_NAME is null but the row is kept.
            strQuery = strQuery & "            (select DOCTOR.DOC_NAME from doctor where DOCTOR.DO_CODE=PATSURREQMAST.RQ_DOCODE ) DOC_NAME,"
            ' NVL supplies defaults for missing values: SRN_HOURS becomes 0 and SRC_RESCHEDULE
            ' becomes 'N'.
            strQuery = strQuery & "            SURMAST.SRC_DESC,nvl(SURMAST.SRN_HOURS,0) SRN_HOURS,PATSURREQMAST.SRC_REMARKS Remarks,NVL(patsurreqmast.SRC_RESCHEDULE,'N') SRC_RESCHEDULE,"
            strQuery = strQuery & "          patsurreqmast.An_Code,Anc_Desc, patsurreqmast.PRC_SURGERYNAME SurgeryFreeText,'' tbSlnoUniq,nvl(patsurreqmast.PRC_PRIMARY,'Y') PrimarySurgery "
            strQuery = strQuery & "       FROM patsurreqmast,  surmast,Anestype"
            ' A null RQ_STATUS is read as 'N', so requests with no status are left out along with
            ' every status other than 'A' and 'R'.
            strQuery = strQuery & "      WHERE     NVL (RQ_STATUS, 'N') IN ('A', 'R')"
            ' The Oracle (+) outer joins keep a request even when it has no matching surgery or
            ' anesthesia type; the columns from those tables then come back null.
            strQuery = strQuery & "            AND PATSURREQMAST.SR_CODE = SURMAST.SR_CODE(+)"
            strQuery = strQuery & "            AND PATSURREQMAST.AN_CODE = Anestype.An_CODE(+)"
            ' OleDb ignores parameter names and binds by position, so this single placeholder
            ' takes the one value added below.
            strQuery = strQuery & "   AND  SR_SLNOUQ = ?"
            myCommand.Parameters.AddWithValue("?", UniqSrSlno.Trim)
            strQuery = strQuery & "   ORDER BY RQ_SURDATE DESC"

            myCommand.CommandText = strQuery
            ''added on 9-10-09 for performace imrovement
            Using dr As OleDb.OleDbDataReader = myCommand.ExecuteReader()
                ' Load reads the whole result before the Using block closes the reader, and the
                ' reader is closed before the connection is.
                dt.Load(dr)
            End Using

            myConnection.Close()
            Return dt
        Catch ex As Exception
            ' The log text includes the raw URL of the current web request, so this path expects
            ' to run inside an HTTP request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This runs after the Return as well, so the connection is closed and disposed on both
            ' the success path and the failure path.
            myConnection.Close()
            myCommand.Dispose()
            myConnection.Dispose()
            objAppSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns active doctors linked to MH_Code that have an email address, sorted by name. When
    ''' _Filter is given, only names that contain it are returned, ignoring case.
    ''' </summary>
    Public Function GetDoctors(ByVal MH_Code As String, Optional ByVal _Filter As String = "") As DataTable

        Dim objAppSettings As New AppSettings ' Declaring the application settings class
        Dim myConnection As New OleDb.OleDbConnection ' Connection Variable for Opening connection to database, using information from application settings
        Dim myCommand As New OleDb.OleDbCommand ' A Command variable for sending commands to database
        Dim dt As New DataTable ' DataTable variable for holding data after it is retrieved
        Dim strQuery As String = "" ' Holds sql query

        Dim strWhereClause As String = ""

        Try
            ' Open database connection
            myConnection.ConnectionString = objAppSettings.GetConnectionString
            myConnection.Open()

            ' Set connection for command
            myCommand.Connection = myConnection

            ' Create sql query
            strQuery = strQuery & "            SELECT doctor.DOC_NAME,doctor.do_Code,doctor.DOC_EMAIL,(REPLACE(NVL(SALUTATION.SAC_ALIAS,'DR'),'.','')||'. ' || DOC_NAME) DoctorWithTitle  "
            strQuery = strQuery & "      FROM doctor,"
            strQuery = strQuery & "           doctor_multi,"
            strQuery = strQuery & "           department,"
            strQuery = strQuery & "           speciality, SALUTATION "
            ' The outer join keeps doctors who have no salutation, while the inner join gives one
            ' row for each matching doctor_multi record.
            strQuery = strQuery & "     WHERE     Doctor.do_code = doctor_multi.do_code and DOCTOR.SA_CODE=SALUTATION.SA_CODE(+) "
            strQuery = strQuery & "           AND doctor.doc_STATUS = 'Y'"

            strQuery = strQuery & "           AND doctor_multi.doc_STATUS = 'Y'"
            strQuery = strQuery & "           AND doctor.sp_code = speciality.sp_code"

            ' Doctors whose speciality or department row is missing are dropped by these inner
            ' joins, and so are doctors with a null email.
            strQuery = strQuery & "           AND department.dp_code = speciality.dp_code and doctor.DOC_EMAIL is not null"

            ' MH_Code must be bound first because its placeholder comes before the optional
            ' filter's placeholder.
            strQuery = strQuery & "           AND doctor_multi.MH_CODE = ?"
            myCommand.Parameters.AddWithValue("?", MH_Code.Trim)

            ' A blank or whitespace-only filter adds no condition. Otherwise both sides are
            ' upper-cased and the value is wrapped in '%' inside the SQL, so any LIKE wildcard
            ' characters in the filter act as patterns.
            If _Filter.Trim.Length > 0 Then
                strQuery = strQuery & " and  upper(doctor.DOC_NAME) like '%' || ? || '%'"
                myCommand.Parameters.AddWithValue("?", _Filter.Trim.ToUpper)
            End If
            strQuery = strQuery & "  ORDER BY doc_name"
            myCommand.CommandText = strQuery

            ''added on 9-10-09 for performace imrovement
            Using dr As OleDb.OleDbDataReader = myCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            ' Close and dispose of database connection
            myConnection.Close()

            ' Return datatable which contains data from database
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Exception Occured. Return nothing
            Return Nothing
        Finally
            ' Dispose also closes the connection, which covers the path where the Catch returns
            ' before the explicit Close.
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the code and description of every wound level whose status is 'Y'; there is no ORDER
    ''' BY, so row order is whatever the database returns.
    ''' </summary>
    Public Function GetWoundLevels() As DataTable

        Dim objAppSettings As New AppSettings ' Declaring the application settings class
        Dim myConnection As New OleDb.OleDbConnection ' Connection Variable for Opening connection to database, using information from application settings
        Dim myCommand As New OleDb.OleDbCommand ' A Command variable for sending commands to database
        Dim dt As New DataTable ' DataTable variable for holding data after it is retrieved
        Dim strQuery As String = "" ' Holds sql query

        Dim strWhereClause As String = ""

        Try
            ' Open database connection
            myConnection.ConnectionString = objAppSettings.GetConnectionString
            myConnection.Open()

            ' Set connection for command
            myCommand.Connection = myConnection

            ' Create sql query
            strQuery = " SELECT SURGWOUNDLEVELS.SW_CODE, SURGWOUNDLEVELS.SWC_DESC "
            strQuery = strQuery & "  FROM SURGWOUNDLEVELS "
            ' Rows with a null SWC_STATUS fail this comparison and are left out.
            strQuery = strQuery & " WHERE SURGWOUNDLEVELS.SWC_STATUS = 'Y' "

            myCommand.CommandText = strQuery

            ''added on 9-10-09 for performace imrovement
            Using dr As OleDb.OleDbDataReader = myCommand.ExecuteReader()
                dt.Load(dr)
            End Using

            ' Close and dispose of database connection
            myConnection.Close()

            ' Return datatable which contains data from database
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Exception Occured. Return nothing
            Return Nothing
        Finally
            ' This runs on both the success path and the failure path, releasing the command and
            ' the connection.
            myCommand.Dispose()
            myConnection.Dispose()
        End Try

    End Function

End Class
