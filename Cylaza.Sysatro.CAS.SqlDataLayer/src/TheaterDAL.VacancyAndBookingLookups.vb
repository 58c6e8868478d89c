' Lookup queries for theatre vacancy and booking screens, run against an Oracle database through
' OleDb. Each public function opens its own connection from AppSettings.GetConnectionString,
' builds SQL with positional ? placeholders, and either loads the rows into a DataTable or, for
' the vacancy check, returns an integer code. OleDb binds parameters by position, so each
' AddWithValue call must come in the same order as its ? in the finished SQL text. Any exception
' is logged through SaveTextToFile with the method name and the current request URL, and the
' function returns Nothing. Finally blocks dispose the command and connection whether the function
' succeeded or failed.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class TheaterDAL

    ''' <summary>
    ''' Always runs five COUNT queries, then returns the code of the first nonzero count in the
    ''' order q1, p, p1, p2, q2: 1 to 5 respectively, or 0 when all are zero. It returns Nothing
    ''' after a logged exception, so callers must tell Nothing apart from 0. Example: if q1=0, p=0
    ''' and p1=2, the result is 3, whatever p2 and q2 are.
    ''' </summary>
    Public Function GetTheaterVecantDetails(ByVal thCode As String, ByVal startDate As DateTime, ByVal EndDate As DateTime, Optional ByVal tbSlno As String = "", Optional ByVal PtNo As String = "") As Object
        Dim err As New AppSettings
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim oledbcomm As New OleDb.OleDbCommand
        Dim msdatatable As New DataTable
        Dim strsql As String = ""

        Try

            oledbconnection.ConnectionString = err.GetConnectionString()
            oledbconnection.Open()

            oledbcomm.Connection = oledbconnection

            ' Counts uncancelled THEATBOOK rows for the theatre that overlap the requested window
            ' in one of three ways: the booking covers the whole window, it starts inside the
            ' window, or it ends inside it. BETWEEN is inclusive, so a booking that ends exactly
            ' at startDate still counts as a clash. Dates are sent as text formatted with the
            ' invariant culture, so the AM/PM marker matches the Oracle AM mask; for example,
            ' 14:30 renders as 02:30:00 PM.
            strsql = " SELECT COUNT (*) STATUS "
            strsql += "  FROM THEATBOOK "
            strsql += " WHERE ( ( ( (TBD_DATE <= "
            strsql += "                 TO_DATE ('" + startDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM') "
            strsql += "              AND TBD_ENDDATE >= "
            strsql += "                     TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM')))"
            strsql += "          OR (TBD_DATE BETWEEN TO_DATE ('" + startDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM')"
            strsql += "                           AND TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM'))"
            strsql += "          OR (TBD_ENDDATE BETWEEN TO_DATE ('" + startDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM') "
            strsql += "                              AND TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM')))"

            'If the booking whose surgery completed after the selected time dis the vacancy 
            strsql &= "   and (nvl(TBD_SURGCOMPLETEDON,TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM'))>= TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM'))"
            ' Because of the NVL condition above, a booking with no TBD_SURGCOMPLETEDON is treated
            ' as completing at EndDate and still counts. A booking is dropped only when its
            ' recorded completion time is earlier than EndDate.
            strsql &= "        AND OT_CODE = ? "
            strsql &= "        AND NVL (TB_CANCEL, 'N') = 'N') "
            ' The OT_CODE placeholder is the first ? in this query, so thCode must be bound first.
            ' The serial-number value, when present, follows it in the same order as its
            ' placeholder is appended.
            oledbcomm.Parameters.Clear()
            oledbcomm.Parameters.AddWithValue("?", thCode.Trim)
            ' A non-empty tbSlno leaves out of the count the booking whose TB_SLNOUQ, or TB_SLNO
            ' when that is null, equals it. The whole trimmed string binds as one value, so NOT IN
            ' compares against a single value only.
            If tbSlno.Trim().Length > 0 Then
                strsql += "          AND  NVL(TB_SLNOUQ ,TB_SLNO)  NOT IN (?) "
                oledbcomm.Parameters.AddWithValue("?", tbSlno.Trim)
            End If

            Dim q1 As Integer = 0
            oledbcomm.CommandText = strsql
            ' COUNT(*) always yields one row. The Object returned by ExecuteScalar is converted
            ' implicitly to Integer.
            q1 = oledbcomm.ExecuteScalar

            ' Counts active, uncancelled blocks on this theatre whose BLK_FROM..BLK_TO range
            ' contains startDate, with both ends inclusive.
            strsql = "         SELECT COUNT (*)  STATUS "
            strsql &= "  FROM BLOCKTHEATRE  "
            strsql &= " WHERE  OT_CODE = ?    "
            strsql &= "       AND  TO_DATE ('" + startDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM') >= BLOCKTHEATRE.BLK_FROM   "
            strsql &= "       AND  TO_DATE ('" + startDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM') <= BLOCKTHEATRE.BLK_TO    "
            strsql &= "       AND NVL(BLOCKTHEATRE.BLK_CANCEL,'N')='N' "
            oledbcomm.Parameters.Clear()
            oledbcomm.Parameters.AddWithValue("?", thCode.Trim)

            Dim p As Integer = 0
            oledbcomm.CommandText = strsql
            p = oledbcomm.ExecuteScalar

            ' Same test as p, but for EndDate: catches a block that starts inside the window and
            ' runs past its end.
            strsql = "        SELECT COUNT (*)  STATUS "
            strsql &= "  FROM BLOCKTHEATRE  "
            strsql &= " WHERE OT_CODE = ?     "
            strsql &= "       AND  TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM') >= BLOCKTHEATRE.BLK_FROM  "
            strsql &= "       AND    TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM') <= BLOCKTHEATRE.BLK_TO   "
            strsql &= "       AND NVL(BLOCKTHEATRE.BLK_CANCEL,'N')='N'  "
            oledbcomm.Parameters.Clear()
            oledbcomm.Parameters.AddWithValue("?", thCode.Trim)

            Dim p1 As Integer = 0
            oledbcomm.CommandText = strsql
            p1 = oledbcomm.ExecuteScalar

            ' Counts blocks lying wholly inside the window, which the two point tests miss.
            ' Example with a 10:00–12:00 window: a block from 10:30 to 11:00 gives p=0, p1=0,
            ' p2=1, so the result is 4. A block from 11:00 to 13:00 gives p1=1, so the result is
            ' 3.
            strsql = "        SELECT COUNT (*)  STATUS "
            strsql &= "  FROM BLOCKTHEATRE  "
            strsql &= " WHERE OT_CODE = ?     "
            strsql &= "       AND BLOCKTHEATRE.BLK_FROM >= TO_DATE ('" + startDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM')  "
            strsql &= "       AND BLOCKTHEATRE.BLK_TO <=  TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM')  "
            strsql &= "       AND NVL(BLOCKTHEATRE.BLK_CANCEL,'N')='N'  "
            oledbcomm.Parameters.Clear()
            oledbcomm.Parameters.AddWithValue("?", thCode.Trim)

            Dim p2 As Integer = 0
            oledbcomm.CommandText = strsql
            p2 = oledbcomm.ExecuteScalar

            ' Same overlap test as q1, but with no OT_CODE or surgery-completion filter. It is
            ' limited instead to rows whose PT_NO equals PtNo, so a matching booking in any
            ' theatre counts.
            strsql = "       SELECT COUNT (*) STATUS "
            strsql &= "  FROM THEATBOOK "
            strsql &= " WHERE ( ( ( (TBD_DATE <= "
            strsql &= "                 TO_DATE ('" + startDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM') "
            strsql &= "              AND TBD_ENDDATE >= "
            strsql &= "                     TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM'))"
            strsql &= "          OR (TBD_DATE BETWEEN TO_DATE ('" + startDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM')"
            strsql &= "                           AND TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM'))"
            strsql &= "          OR (TBD_ENDDATE BETWEEN TO_DATE ('" + startDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM') "
            strsql &= "                              AND TO_DATE ('" + EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy HH:MI:SS AM')))"
            strsql &= "        AND NVL (TB_CANCEL, 'N') = 'N') "
            ' Parameters are rebuilt from empty. The optional serial-number placeholder comes
            ' before PT_NO in the text, so it is bound first, matching OleDb positional order.
            oledbcomm.Parameters.Clear()
            If tbSlno.Trim().Length > 0 Then
                strsql &= "          AND NVL(TB_SLNOUQ ,TB_SLNO)  NOT IN (?) "
                oledbcomm.Parameters.AddWithValue("?", tbSlno.Trim)
            End If
            strsql &= " AND THEATBOOK.PT_NO= ?)"
            ' A Nothing PtNo is bound as an empty string rather than a null value.
            oledbcomm.Parameters.AddWithValue("?", If(PtNo, ""))
            Dim q2 As Integer = 0
            oledbcomm.CommandText = strsql
            q2 = oledbcomm.ExecuteScalar

            ' The checks are ordered, so a clash with another booking (1) hides any block results.
            ' Block codes 2–4 hide the PT_NO clash (5).
            If q1 > 0 Then
                Return 1 ' Already Theatre consumed, Pls Select another theatre
            ElseIf p > 0 Then
                Return 2 ' This Theatre and Requested time is already blocked in Block theatre scren 
            ElseIf p1 > 0 Then
                Return 3
            ElseIf p2 > 0 Then
                Return 4 ' The given time is within  blocked time
            ElseIf q2 > 0 Then
                Return 5
            Else
                Return 0
            End If

        Catch ex As Exception
            ' Builds the log text from the reflected type and method names and the current
            ' request's RawUrl, so the call expects to run inside a web request.
            err.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return statements too, so the connection is closed and
            ' disposed on success as well as after an error.
            oledbconnection.Close()
            oledbcomm.Dispose()
            oledbconnection.Dispose()
            err = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the uncancelled bookings whose SR_SLNO matches, joined to their theatre, surgery, OT
    ''' table and ICD code descriptions. Constant columns Saved=1 and Removed=0 are added to every
    ''' row for the caller to use.
    ''' </summary>
    Public Function GetBookingDetails(ByVal SrSlno As String) As DataTable
        Dim err As New AppSettings
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim oledbcomm As New OleDb.OleDbCommand
        Dim msdatatable As New DataTable
        Dim strsql As String = ""

        Try

            oledbconnection.ConnectionString = err.GetConnectionString()
            oledbconnection.Open()

            oledbcomm.Connection = oledbconnection

            strsql = "             SELECT THEATBOOK.TB_SLNO,"
            strsql += "        THEATBOOK.TBD_DATE ScheStrTime,"
            strsql += "        THEATBOOK.PT_NO,"
            strsql += "        THEATBOOK.TH_CODE,"
            strsql += "        THEATBOOK.SR_CODE SurgCode,"
            strsql += "        THEATBOOK.DO_CODE,"
            strsql += "        THEATBOOK.THN_HOURS Duration,"
            strsql += "        THEATBOOK.SLNO Priority,"
            strsql += "        THEATBOOK.TBD_ENDDATE ScheEndTime,"
            strsql += "        THEATBOOK.IP_NO,"
            strsql += "        THEATBOOK.TBC_MHCODE,"
            strsql += "        THEATBOOK.OT_CODE,"
            strsql += "        theatre.THC_DESC,"
            strsql += "        SURMAST.SRC_DESC SugeryName,"
            strsql += "        OTTABLES.OTC_DESC,"
            strsql += "         ICDSCODES.IC_CODE ICDCode,"
            strsql += "         ICDSCODES.ICC_DESC Diagnosis,"
            strsql += "         THEATBOOK.IC_CODE DiagCode,1 Saved,0 Removed,TH_REMARK Remarks"
            strsql += "   FROM THEATBOOK,theatre,surmast,OTTABLES,ICDSCODES"
            strsql += "   where theatbook.th_code=theatre.th_code"
            strsql += "   and THEATBOOK.SR_CODE=SURMAST.SR_CODE"
            ' Only OTTABLES uses an Oracle (+) outer join: a booking with no matching OT_CODE is
            ' still returned, with a null OTC_DESC. A booking missing its theatre, surgery or ICD
            ' code row is dropped by the inner joins.
            strsql += "   and THEATBOOK.OT_CODE=OTTABLES.OT_CODE(+)"
            strsql += "        and THEATBOOK.IC_CODE=ICDSCODES.IC_CODE  and nvl(THEATBOOK.TB_CANCEL,'N')='N' "
            strsql += "  and THEATBOOK.SR_SLNO=?"
            oledbcomm.Parameters.AddWithValue("?", SrSlno.Trim())
            oledbcomm.CommandText = strsql
            Using dr As OleDbDataReader = oledbcomm.ExecuteReader()
                msdatatable.Load(dr)
            End Using
            oledbconnection.Close()

            Return msdatatable
        Catch ex As Exception
            err.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbconnection.Close()
            oledbcomm.Dispose()
            oledbconnection.Dispose()
            err = Nothing
        End Try
    End Function



    ''' <summary>
    ''' Returns active theatres (THC_STATUS='Y') for the hospital code held in the session, ordered
    ''' by description, with an optional filter on the description.
    ''' </summary>
    Public Function GetTheatreDetails(Optional ByVal _filter As String = "") As DataTable
        Dim err As New AppSettings
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim oledbcomm As New OleDb.OleDbCommand
        Dim msdatatable As New DataTable
        Dim strsql As String = ""
        Try
            oledbconnection.ConnectionString = err.GetConnectionString()
            oledbconnection.Open()
            oledbcomm.Connection = oledbconnection
            strsql = " SELECT THEATRE.THC_DESC,THEATRE.TH_CODE,OU_CODE,MH_CODE FROM  THEATRE WHERE THEATRE.THC_STATUS='Y' "
            strsql += "     AND MH_CODE= ? "
            ' If the session has no "HoCode" entry, ToString on Nothing throws, and the function
            ' logs the error and returns Nothing.
            oledbcomm.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            If _filter.Trim().Length > 0 Then
                ' The match ignores case because both sides are uppercased, and Oracle || wraps
                ' the value in % wildcards. For example, "ort" matches "Main ORTHO Theatre". Any %
                ' or _ typed into the filter also acts as a wildcard.
                strsql += "  AND  UPPER(THEATRE.THC_DESC) LIKE '%' || ? || '%'"
                oledbcomm.Parameters.AddWithValue("?", _filter.Trim().ToUpper)
            End If
            strsql += " ORDER BY THEATRE.THC_DESC "
            oledbcomm.CommandText = strsql


            Using dr As OleDbDataReader = oledbcomm.ExecuteReader()
                msdatatable.Load(dr)
            End Using
            oledbconnection.Close()
            Return msdatatable
        Catch ex As Exception
            err.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbconnection.Close()
            oledbcomm.Dispose()
            oledbconnection.Dispose()
            err = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns active outlets of one hospital, ordered by description, optionally limited to one
    ''' OUC_TYPE.
    ''' </summary>
    Public Function Getoutlets(ByVal _filter As String, ByVal MHCode As String) As DataTable
        Dim err As New AppSettings
        Dim oleCMD As New OleDbCommand
        Dim oleConnection As New OleDbConnection
        Dim strsql As String = ""
        Dim msdatatable As New DataTable
        oleCMD = New OleDbCommand
        oleConnection = New OleDbConnection

        Try
            oleConnection.ConnectionString = err.GetConnectionString()
            oleConnection.Open()
            oleCMD.Connection = oleConnection
            ' Len treats Nothing as 0, so a null or empty MHCode throws here. The exception is
            ' logged and Nothing is returned. The connection is already open at this point and is
            ' released in Finally.
            If Len(MHCode) <= 0 Then
                Throw New Exception("Invalid Hospital Code")
            End If
            strsql = " SELECT OUTLET.OU_CODE, OUTLET.OUC_DESC FROM OUTLET  WHERE OUTLET.OUC_STATUS='Y' and OUTLET.OUC_MHCODE=?"
            oleCMD.Parameters.AddWithValue("?", MHCode.Trim())
            ' _filter is neither trimmed nor uppercased, so OUC_TYPE must match it exactly.
            ' Nothing or an empty string means no type filter.
            If Len(_filter) > 0 Then
                strsql = strsql & " and OUC_TYPE=?"
                oleCMD.Parameters.AddWithValue("?", _filter)
            End If
            strsql = strsql + " ORDER BY OUTLET.OUC_DESC"
            oleCMD.CommandText = strsql
            Using dr As OleDbDataReader = oleCMD.ExecuteReader
                msdatatable.Load(dr)
            End Using

            Return msdatatable
        Catch ex As Exception
            err.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleConnection.Close()
            oleCMD.Dispose()
            oleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists every MULTIHOSPITAL row, ordered by description, with no status filter and no
    ''' parameters.
    ''' </summary>
    Public Function GetHospitals() As DataTable
        Dim err As New AppSettings
        Dim oleCMD As New OleDbCommand
        Dim oleConnection As New OleDbConnection
        Dim strsql As String = ""
        Dim msdatatable As New DataTable
        oleCMD = New OleDbCommand
        oleConnection = New OleDbConnection

        Try
            oleConnection.ConnectionString = err.GetConnectionString()
            oleConnection.Open()
            oleCMD.Connection = oleConnection

            strsql = " select MH_CODE, MHC_DESC   from MULTIHOSPITAL   order by MHC_DESC"


            oleCMD.CommandText = strsql
            Using dr As OleDbDataReader = oleCMD.ExecuteReader
                msdatatable.Load(dr)
            End Using

            Return msdatatable
        Catch ex As Exception
            err.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleConnection.Close()
            oleCMD.Dispose()
            oleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists PSTPARAM stores by description. A blank or whitespace-only search returns every row,
    ''' while other input is matched as a case-insensitive substring.
    ''' </summary>
    Public Function GetStores(ByVal Searchval As String) As DataTable
        Dim err As New AppSettings
        Dim oledbcomm As New OleDb.OleDbCommand
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim msdatatable As New DataTable
        Dim strsql As String = ""
        Dim sqlstring As String = ""

        Try
            oledbconnection.ConnectionString = err.GetConnectionString()
            oledbconnection.Open()
            oledbcomm.Connection = oledbconnection
            strsql = " SELECT PSTPARAM.ST_CODE, PSTPARAM.PSC_DESC FROM PSTPARAM  "
            If Len(Trim(Searchval)) > 0 Then
                strsql = strsql & " where UPPER(PSTPARAM.PSC_DESC) like '%' || ? || '%' "
                oledbcomm.Parameters.AddWithValue("?", UCase(Trim(Searchval)))
            End If
            strsql = strsql & " order by PSC_DESC "
            oledbcomm.CommandText = strsql
            Using dr As OleDbDataReader = oledbcomm.ExecuteReader()
                msdatatable.Load(dr)
            End Using
            oledbconnection.Close()
            Return msdatatable
        Catch ex As Exception
            err.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' There is no Close here, but disposing the connection also closes it when an
            ' exception skips the Close on the success path.
            oledbcomm.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the stores recorded in MEDICALSTORES, with descriptions from PSTPARAM. ROW_NUMBER
    ''' numbers the rows 1..n in description order. The constant string column checked='1' comes
    ''' back on every row for the caller to bind as a selection flag.
    ''' </summary>
    Public Function GetExistingMedicalStores() As DataTable
        Dim err As New AppSettings
        Dim oledbcomm As New OleDb.OleDbCommand
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim msdatatable As New DataTable
        Dim strsql As String = ""
        Dim sqlstring As String = ""

        Try
            oledbconnection.ConnectionString = err.GetConnectionString()
            oledbconnection.Open()
            oledbcomm.Connection = oledbconnection

            strsql = " select  row_number() over ( order by P.PSC_DESC asc ) SLno,  M.ST_CODE, P.PSC_DESC, '1' checked from MEDICALSTORES M, PSTPARAM P where M.ST_CODE=P.ST_CODE order by P.PSC_DESC "

            oledbcomm.CommandText = strsql
            Using dr As OleDbDataReader = oledbcomm.ExecuteReader()
                msdatatable.Load(dr)
            End Using
            oledbconnection.Close()
            Return msdatatable
        Catch ex As Exception
            err.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the MULTIHOSPITAL settings row for one hospital code: availability checks, approval
    ''' flags, messaging flags and fee category codes. An unknown code gives an empty table rather
    ''' than Nothing.
    ''' </summary>
    Public Function RetrieveApprovalBookingAlertParameters(ByVal MH_CODE As String) As DataTable
        Dim err As New AppSettings
        Dim oledbcomm As New OleDb.OleDbCommand
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim msdatatable As New DataTable
        Dim strsql As String = ""
        Dim sqlstring As String = ""
        Try
            oledbconnection.ConnectionString = err.GetConnectionString()
            oledbconnection.Open()
            oledbcomm.Connection = oledbconnection
            strsql = " SELECT MHC_CHKSURGEONAVAILABILIITY, MHC_CHKANAESTHAVAILABILIITY,MHC_CHKCIRNURSEAVAILABILIITY, MHC_CHKSCRUPNURSEAVAILABILIITY, MHC_CHKEQUIPAVAILABILIITY, MHC_SURGEONAPROVALREQD, MHC_ANAESTHAPROVALREQD,MHC_EQUIPMENTAPROVALREQD,MHC_ERSMSTOANESTH,MHC_ERSMSTONURSE,MHC_ERSMSTOSURGEON,MHC_SCRUPNSAPROVALREQD,MHC_CIRCULNSAPROVALREQD,MHN_PENDRESOURAPRVLHRS,MHC_STERNALENABLE,MHC_THSREQADMNTYPE,MHC_THSREQOTHERDETAILS,"
            ' Each scalar subquery fetches the PROCATEGORY description for a fee code and yields
            ' null when none matches. If more than one PROCATEGORY row has that code, Oracle
            ' raises a single-row subquery error, and the function logs it and returns Nothing.
            strsql &= "   MHC_SRPCCODE SurgeronFeeCode, (SELECT PCC_DESC FROM PROCATEGORY WHERE PC_CODE=MHC_SRPCCODE) SurgeronFeeDesc, "
            strsql &= "       MHC_ANPCCODE AnesthesiologistFeeCode, (SELECT PCC_DESC FROM PROCATEGORY WHERE PC_CODE=MHC_ANPCCODE) AnesthesiologistFeeDesc, "
            strsql &= "       MHC_ACPCCODE AnesthesiaFeeCode, (SELECT PCC_DESC FROM PROCATEGORY WHERE PC_CODE=MHC_ACPCCODE) AnesthesiaFeeDesc, MHC_ALLOWSUMMARYSURGFEE "
            strsql &= " FROM MULTIHOSPITAL where MH_CODE =? "
            oledbcomm.Parameters.AddWithValue("?", Trim(MH_CODE))

            oledbcomm.CommandText = strsql
            Using dr As OleDbDataReader = oledbcomm.ExecuteReader()
                msdatatable.Load(dr)
            End Using
            oledbconnection.Close()
            Return msdatatable
        Catch ex As Exception
            err.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbcomm.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function
End Class
