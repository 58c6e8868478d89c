' Data-access routines for inpatient admission that look up patient payment validity, room
' categories, nursing stations, room types, beds, a patient's type and attached doctors. Each
' method opens its own OleDb connection from AppSettings, builds Oracle-style SQL with positional
' "?" placeholders, and returns either a count or a DataTable filled through a data reader. On any
' exception the method logs the message with the current request URL through SaveTextToFile and
' returns 0 or Nothing, and a Finally block disposes the command and connection. No state is
' shared between calls. The RC_CODE, NS_CODE and RT_CODE columns returned by the category,
' nursing-station and room-type lookups are the same codes that the room-type and bed queries take
' as filters.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Entities
Imports System.Reflection

Partial Public Class IPAdmissionDAL
    ''' <summary>
    ''' Counts patient_paymentType rows for this patient and hospital code whose validity window
    ''' contains the admission date, so a result above zero means at least one payment arrangement
    ''' covers that day.
    ''' </summary>
    Function CheckAdvanceBookingOfPatient(ByVal Pt_No As String, ByVal mhcode As String, ByVal admissionDate As Date) As Integer
        Dim objSettings As New AppSettings
        Dim SqlString As String = ""
        Dim sqlconn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim value As Integer = 0
        Try
            sqlconn.ConnectionString = objSettings.GetConnectionString
            sqlconn.Open()
            cmd.Connection = sqlconn
            SqlString = " SELECT Count(*)  "
            SqlString &= "From patient_paymentType "
            SqlString &= "WHERE PT_NO = ? "
            ' OleDb binds "?" placeholders by position, not by name, so every AddWithValue must
            ' follow the order of its placeholder in the SQL text. A Nothing argument is sent as
            ' an empty string.
            cmd.Parameters.AddWithValue("PT_NO", If(Pt_No, ""))
            SqlString &= "AND MH_CODE = ? "
            cmd.Parameters.AddWithValue("MH_CODE", If(mhcode, ""))
            ' Both ends of the window are inclusive. The date is compared twice, so it needs two
            ' placeholders and two parameters even though they carry the same value.
            SqlString &= "AND (TO_DATE(?, 'dd/mm/yyyy') >= PTD_VALIDFROM AND " & _
                        " TO_DATE(?, 'dd/mm/yyyy') <= PTD_VALIDTO) "
            ' The date is formatted with the invariant culture so the text always matches the
            ' 'dd/mm/yyyy' mask given to TO_DATE. For example, day 5 of month 3 becomes "05/03/"
            ' followed by the four-digit year, whatever the server's regional settings are.
            cmd.Parameters.AddWithValue("VALIDFROM", admissionDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            cmd.Parameters.AddWithValue("VALIDTO", admissionDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            cmd.CommandText = SqlString
            ' Count(*) always returns exactly one row, so ExecuteScalar yields a number here, zero
            ' when nothing matches. The Return inside Try still runs the Finally disposal.
            value = CInt(cmd.ExecuteScalar())
            Return value
        Catch ex As Exception
            ' A failure is logged with the method name and request URL and reported as 0, which
            ' the caller sees the same way as "no covering record".
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            sqlconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the patient's payment-type rows for this hospital code that are active and applicable
    ''' to inpatients. The raw count is returned rather than a flag, so callers test for a value
    ''' greater than zero.
    ''' </summary>
    Function PatientPaymentStatus(ByVal Pt_No As String, ByVal mhcode As String) As Integer
        Dim objSettings As New AppSettings
        Dim SqlString As String = ""
        Dim sqlconn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim Result As Integer = 0
        Dim value As Integer
        Try
            sqlconn.ConnectionString = objSettings.GetConnectionString
            sqlconn.Open()
            cmd.Connection = sqlconn
            SqlString = " SELECT Count(*)  "
            SqlString &= "From patient_paymentType  "
            SqlString &= "WHERE PT_NO = ? "
            cmd.Parameters.AddWithValue("PT_NO", If(Pt_No, ""))
            SqlString &= "AND MH_CODE = ? "
            cmd.Parameters.AddWithValue("MH_CODE", If(mhcode, ""))
            ' Both flags must be 'Y'. A row that is active but not applicable to inpatients is not
            ' counted.
            SqlString &= "AND PTC_STATUS = 'Y'  "
            SqlString &= "and PTC_IPAPPLICABLE = 'Y' "
            cmd.CommandText = SqlString
            Result = CInt(cmd.ExecuteScalar())
            value = Result
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            value = 0
        Finally
            cmd.Dispose()
            sqlconn.Dispose()
        End Try
        ' The value is returned after the Try block, so both the success path and the
        ' logged-failure path (which sets 0) leave through this single return.
        Return value
    End Function


    ''' <summary>
    ''' Returns RC_CODE, RCC_DESC and RCC_ALIAS of active room categories, optionally narrowed to
    ''' descriptions that contain the search text, ignoring case.
    ''' </summary>
    Public Function GetAdmissionCategory(Optional ByVal sSearch As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim strsql As String = ""
        Dim sqlconn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        Dim value As New DataTable


        Try
            sqlconn.ConnectionString = objSettings.GetConnectionString
            sqlconn.Open()

            strsql = " SELECT RC_CODE,  "
            strsql &= "RCC_DESC, "
            strsql &= "RCC_ALIAS   "
            strsql &= "FROM  "
            strsql &= "ROOMCATEGORY  "
            strsql &= "WHERE RCC_STATUS='Y'  "

            ' A search made only of spaces adds no filter, so every active category is returned.
            If sSearch.Trim() <> "" Then
                ' The column and the parameter are both upper-cased so the contains-match ignores
                ' case. For example, "gen" becomes "GEN" and matches a description "General Ward"
                ' through UPPER.
                strsql &= " AND upper(RCC_DESC) like '%' || ? || '%' "
                sqlcmd.Parameters.AddWithValue("RCC_DESC", sSearch.ToUpper())
            End If

            strsql &= " ORDER BY RCC_DESC "

            sqlcmd.Connection = sqlconn

            sqlcmd.CommandText = strsql
            ' DataTable.Load consumes the reader inside the Using block, so the reader is closed
            ' before the connection is closed and disposed.
            Using dreader As OleDbDataReader = sqlcmd.ExecuteReader
                value.Load(dreader)
            End Using
            sqlconn.Close()
            Return value
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing rather than an empty table means callers must check for Nothing
            ' before reading rows.
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active nursing stations for one hospital code, optionally filtered by a contains-match
    ''' on the description, and ordered by alias.
    ''' </summary>
    Public Function GettingNursingStation(Optional ByVal mhcode As String = "", Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim strsql As String = ""
        Dim sqlconn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        Dim value As New DataTable

        Try
            sqlconn.ConnectionString = objSettings.GetConnectionString
            sqlconn.Open()
            sqlcmd.Connection = sqlconn
            strsql = " SELECT  nurstation.ns_code , "
            strsql &= "nurstation.nsc_alias ,nurstation.nsc_desc "
            strsql &= "FROM nurstation  "
            strsql &= "WHERE ( NURSTATION.NSC_STATUS = 'Y' )  "

            ' Unlike the category lookup, this test uses Length without Trim, so a filter made of
            ' spaces still adds the LIKE clause and searches for those spaces.
            If sFilterConditions.Length > 0 Then
                strsql &= " AND upper(nurstation.nsc_desc) like '%' || ? || '%' "
                sqlcmd.Parameters.AddWithValue("NSC_DESC", sFilterConditions.ToUpper())
            End If

            ' The hospital-code condition is added after the optional filter so that its parameter
            ' follows the NSC_DESC parameter. Placeholders are positional, so moving this clause
            ' above the filter would require moving its AddWithValue as well.
            strsql &= " and nurstation.NSC_MHCODE = ? "
            sqlcmd.Parameters.AddWithValue("NSC_MHCODE", If(mhcode, ""))
            strsql &= " ORDER BY nurstation.nsc_alias  ASC "
            sqlcmd.CommandText = strsql
            Using dreader As OleDbDataReader = sqlcmd.ExecuteReader
                value.Load(dreader)
            End Using
            sqlconn.Close()
            Return value
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a room-type list for a hospital code. The main query can be narrowed by category,
    ''' booked room type or shared room type and by a text search, and it can be extended by UNION
    ''' ALL with the patient's booked room types and with one shared room type.
    ''' </summary>
    Public Function GetRoomType(ByVal rccode As String, ByVal mhcode As String, Optional ByVal Ptn As String = "", Optional ByVal bookedroomtype As String = "", Optional ByVal blockedstatus As String = "", Optional ByVal nscode As String = "", Optional ByVal SearchVal As String = "", Optional ByVal SharedRoomType As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim strsql As String = ""
        Dim sqlconn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        Dim value As New DataTable
        Try
            sqlconn.ConnectionString = objSettings.GetConnectionString
            sqlconn.Open()

            strsql = " SELECT distinct ROOMTYPE.RT_CODE , "
            strsql &= " ROOMTYPE.RTC_DESC , "
            strsql &= " ROOMTYPE.RTC_ALIAS , "
            strsql &= " ROOMTYPE.RMC_COMMONOCCUPTYPE , "
            strsql &= " ROOMTYPE.RC_CODE    "
            ' The Oracle (+) outer join keeps room types that have no beds. Because no bed columns
            ' are selected, DISTINCT collapses the repeated rows that a room type with several
            ' beds would otherwise produce.
            strsql &= "   from roomtype ,bed where  "
            strsql &= "   roomtype.rt_code =bed.rt_code(+) "
            strsql &= "   and  ROOMTYPE.RTC_STATUS = 'Y' and  ROOMTYPE.RTC_MHCODE = ? "
            sqlcmd.Parameters.AddWithValue("RTC_MHCODE", If(mhcode, ""))
            ' When a category code is given, the result holds that category's room types plus the
            ' room type passed as bookedroomtype, even if it belongs to another category. The
            ' shared-room branch is used only when rccode is empty.
            If rccode <> "" Then
                strsql &= "   and (ROOMTYPE.rc_code= ? OR  roomtype. rt_code= ?  " & ")"
                sqlcmd.Parameters.AddWithValue("RC_CODE", If(rccode, ""))
                sqlcmd.Parameters.AddWithValue("RT_CODE", If(bookedroomtype, ""))
            ElseIf SharedRoomType <> "" Then
                strsql &= " and roomtype. rt_code= ?"
                sqlcmd.Parameters.AddWithValue("RT_CODE", If(bookedroomtype, ""))
                strsql &= " and roomtype.RMC_SHAREDROOMTYPE= ?"
                sqlcmd.Parameters.AddWithValue("RMC_SHAREDROOMTYPE", If(SharedRoomType, ""))
            End If
            ' The search applies only to the first SELECT. Rows added later by the UNION ALL
            ' branches are not filtered by it.
            If SearchVal.Trim().Length > 0 Then
                strsql &= " AND (      UPPER(ROOMTYPE.RTC_DESC)  LIKE '%' || ? || '%'     "
                sqlcmd.Parameters.AddWithValue("RTC_DESC", SearchVal.ToUpper())
                strsql &= "       OR   UPPER(ROOMTYPE.RTC_ALIAS) LIKE '%' || ? || '%'  )  "
                sqlcmd.Parameters.AddWithValue("RTC_ALIAS", SearchVal.ToUpper())
            End If
            ' Any non-empty blockedstatus appends the patient's bed bookings that are not
            ' cancelled. Its PT_NO parameter is added after the search parameters because its
            ' placeholder comes later in the text.
            If blockedstatus <> "" Then


                strsql &= "UNION ALL "
                strsql &= "  "
                strsql &= "  SELECT BEDBOOKING.RT_CODE,"
                strsql &= " ROOMTYPE.RTC_DESC, "
                ' Empty literals fill the columns that BEDBOOKING does not supply, so this branch
                ' has the same five columns as the first SELECT, as UNION ALL requires.
                strsql &= "         '' RTC_ALIAS, "
                strsql &= "           '' RMC_COMMONOCCUPTYPE,  "
                strsql &= "            '' RC_CODE           "
                strsql &= "    FROM BEDBOOKING,ROOMTYPE,DOCTOR "
                strsql &= " WHERE BEDBOOKING.DO_CODE = doctor.do_code and  "
                strsql &= "        BEDBOOKING.PT_NO = ? AND "
                sqlcmd.Parameters.AddWithValue("PT_NO", If(Ptn, ""))
                strsql &= "        BEDBOOKING.RT_CODE = ROOMTYPE.RT_CODE AND "
                strsql &= "        BEDBOOKING.BKC_CANCEL <> 'C' "
            End If

            ' The shared room type itself is added as a further row. UNION ALL does not remove
            ' duplicates, so a room type already listed above can appear twice.
            If SharedRoomType <> "" Then
                strsql &= " UNION ALL "
                strsql &= "   SELECT  ROOMTYPE.RT_CODE ,  ROOMTYPE.RTC_DESC ,  ROOMTYPE.RTC_ALIAS ,"
                strsql &= "   ROOMTYPE.RMC_COMMONOCCUPTYPE ,  ROOMTYPE.RC_CODE from roomtype"
                strsql &= "   where roomtype. rt_code          = ?  AND ROOMTYPE.RTC_STATUS       = 'Y'"
                sqlcmd.Parameters.AddWithValue("SHARED_RT_CODE", If(SharedRoomType, ""))

            End If
            ' "order by 1" sorts the whole combined result by its first column, the room-type
            ' code, because a UNION cannot be ordered by the table-qualified name.
            strsql &= "   order by 1 ASC "
            sqlcmd.Connection = sqlconn
            sqlcmd.CommandText = strsql
            Using dreader As OleDbDataReader = sqlcmd.ExecuteReader
                value.Load(dreader)
            End Using
            sqlconn.Close()
            Return value
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active beds in active nursing stations for one hospital code, together with their
    ''' station, room type, room and category details. The set of beds is chosen by nursing station,
    ''' category, occupancy and a text search.
    ''' </summary>
    Public Function GettingBedDetails(ByVal rcCode As String, ByVal nscode As String, ByVal mhcode As String, ByVal searchval As String, Optional ByVal selectionstatus As String = "", Optional ByVal roomcatcode As String = "") As DataTable
        Dim objSettings As New AppSettings
        Dim strsql As String = ""
        Dim sqlconn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        Dim value As New DataTable

        Try
            sqlconn.ConnectionString = objSettings.GetConnectionString
            sqlconn.Open()
            sqlcmd.Connection = sqlconn

            strsql &= "SELECT  BED.BD_CODE ,   BED.BDC_NO ,   "
            strsql &= "NURSTATION.NSC_ALIAS ,NURSTATION.NSC_DESC ,BED.NS_CODE,BED.RT_CODE,ROOMTYPE.RTC_ALIAS,ROOMTYPE.RTC_DESC , "
            ' NVL reports a missing BDC_HOUR as 'N', so callers always get a value in this column.
            strsql &= "BED.BDC_OCCUP ,nvl(BED.BDC_HOUR,'N')     BDC_HOUR, "
            strsql &= "BED.BDC_MINHOUR  ,ROOMMASTER.RMC_ALIAS  , "
            strsql &= "ROOMTYPE.RC_CODE,ROOMTYPE.RMC_COMMONOCCUPTYPE,ROOMCATEGORY.RCC_ALIAS,ROOMCATEGORY.RCC_DESC, BED.BDC_VIPBED,BED.BDC_ALLOWCATGCHANGE,BED.BDC_SHAREDBED "
            strsql &= "FROM BED ,  NURSTATION ,  ROOMTYPE ,ROOMMASTER,ROOMCATEGORY  "
            strsql &= "WHERE  NURSTATION.NS_CODE = BED.NS_CODE  "
            strsql &= "and ROOMTYPE.RT_CODE = BED.RT_CODE  "
            ' ROOMMASTER and ROOMCATEGORY are outer-joined with (+), so beds without a room
            ' record, or room types without a category, are still listed with blank alias and
            ' category columns.
            strsql &= "AND ROOMMASTER.RM_CODE(+) = BED.RM_CODE "
            strsql &= "AND ROOMTYPE.RC_CODE = ROOMCATEGORY.RC_CODE(+) "
            strsql &= "and BED.BDC_STATUS = 'Y'  "
            strsql &= "AND NURSTATION.NSC_STATUS    = 'Y' "
            strsql &= "AND BED.BDC_MHCODE = ? "
            sqlcmd.Parameters.AddWithValue("BDC_MHCODE", If(mhcode, ""))
            strsql &= "AND NURSTATION.NSC_MHCODE    = ? "
            sqlcmd.Parameters.AddWithValue("NSC_MHCODE", If(mhcode, ""))
            ' This category filter sits on the inner join side of ROOMCATEGORY, so when it is
            ' given, beds whose room type has no category drop out.
            If roomcatcode <> "" Then
                strsql &= "and ROOMCATEGORY.RC_CODE= ? "
                sqlcmd.Parameters.AddWithValue("RC_CODE", If(roomcatcode, ""))
            End If
            ' With an empty selectionstatus, only beds whose occupancy is 'A' qualify, and a
            ' missing occupancy counts as 'A' through NVL.
            If selectionstatus = "" Then
                ' VB's And binds tighter than Or, so this condition reduces to "nscode is not
                ' empty". Whenever a station is given, beds of that station are kept, and so are
                ' beds in any station that are flagged BDC_ALLOWCATGCHANGE='Y'.
                If (nscode <> "" And rcCode <> "" Or nscode <> "" And rcCode = "") Then
                    strsql &= "and ((BED.NS_CODE = ?) or (BED.BDC_ALLOWCATGCHANGE='Y') ) "
                    sqlcmd.Parameters.AddWithValue("NS_CODE", If(nscode, ""))
                    strsql &= "and nvl(bed.bdc_occup,'A') = 'A'   "
                ElseIf (rcCode <> "" And nscode = "") Then
                    strsql &= "and (( ROOMTYPE.RC_CODE = ?) or (BED.BDC_ALLOWCATGCHANGE='Y') ) "
                    sqlcmd.Parameters.AddWithValue("ROOMTYPE_RC_CODE", If(rcCode, ""))
                    strsql &= "and ((nvl(bed.bdc_occup,'A') = 'A') ) "
                ElseIf (nscode = "" And rcCode = "") Then
                    strsql &= "and ((nvl(bed.bdc_occup,'A') = 'A')  ) "
                End If
            Else
                ' A non-empty selectionstatus widens occupancy to 'A' or 'O'. In the two branches
                ' without a station, a bed flagged for category change passes whatever its
                ' occupancy, and the rcCode value is not bound at all.
                If (nscode <> "" And rcCode <> "") Or (nscode <> "" And rcCode = "") Then
                    strsql &= "and ((BED.NS_CODE = ?) or (BED.BDC_ALLOWCATGCHANGE='Y')) "
                    sqlcmd.Parameters.AddWithValue("NS_CODE", If(nscode, ""))
                    strsql &= "and nvl(bed.bdc_occup,'A') in ( 'A','O') "
                ElseIf (rcCode <> "" And nscode = "") Then
                    strsql &= "and ((nvl(bed.bdc_occup,'A') in ( 'A','O')) or (BED.BDC_ALLOWCATGCHANGE='Y'))  "
                ElseIf (nscode = "" And rcCode = "") Then
                    strsql &= "and (nvl(bed.bdc_occup,'A') in ( 'A','O') or (BED.BDC_ALLOWCATGCHANGE='Y')) "
                End If
            End If
            ' The same upper-cased search text is bound three times because each LIKE has its own
            ' placeholder. A bed matches if its number, station alias or room-type alias contains
            ' the text, and an empty text gives the pattern '%%', which matches any non-null
            ' value.
            strsql &= "and ((UPPER(BED.BDC_NO) like '%' || ? || '%')  or (UPPER(NURSTATION.NSC_ALIAS) like '%' || ? || '%') "
            sqlcmd.Parameters.AddWithValue("BDC_NO", searchval.ToUpper)
            sqlcmd.Parameters.AddWithValue("NSC_ALIAS", searchval.ToUpper)
            strsql &= "or (UPPER(ROOMTYPE.RTC_ALIAS) like '%' || ? || '%')) "
            sqlcmd.Parameters.AddWithValue("RTC_ALIAS", searchval.ToUpper)
            ' This ORDER BY sorts bed numbers as text, so "10" sorts before "9".
            strsql &= "ORDER BY BED.BDC_NO    ASC   "
            sqlcmd.CommandText = strsql
            Using dreader As OleDbDataReader = sqlcmd.ExecuteReader
                value.Load(dreader)
            End Using
            sqlconn.Close()
            Return value
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the same detail columns as the bed list, minus BDC_SHAREDBED, for a single active
    ''' bed identified by hospital code and bed code. There is no station-status or occupancy
    ''' condition, so the bed is returned whatever its occupancy.
    ''' </summary>
    Public Function GettingsingleBedDetails(ByVal mhcode As String, ByVal bdcode As String) As DataTable
        Dim objSettings As New AppSettings
        Dim strsql As String = ""
        Dim sqlconn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        Dim value As New DataTable

        Try
            sqlconn.ConnectionString = objSettings.GetConnectionString
            sqlconn.Open()
            sqlcmd.Connection = sqlconn

            strsql = "   SELECT BED.BD_CODE, "
            strsql &= "         BED.BDC_NO, "
            strsql &= "         NURSTATION.NSC_ALIAS, "
            strsql &= "         NURSTATION.NSC_DESC, "
            strsql &= "         BED.NS_CODE, "
            strsql &= "         BED.RT_CODE, "
            strsql &= "         ROOMTYPE.RTC_ALIAS, "
            strsql &= "         ROOMTYPE.RTC_DESC, "
            strsql &= "         BED.BDC_OCCUP, "
            ' As in the bed list, a missing BDC_HOUR is returned as 'N'.
            strsql &= "         NVL (BED.BDC_HOUR, 'N') BDC_HOUR, "
            strsql &= "         BED.BDC_MINHOUR, "
            strsql &= "         ROOMMASTER.RMC_ALIAS, "
            strsql &= "         ROOMTYPE.RC_CODE, "
            strsql &= "         ROOMTYPE.RMC_COMMONOCCUPTYPE, "
            strsql &= "         ROOMCATEGORY.RCC_ALIAS, "
            strsql &= "         ROOMCATEGORY.RCC_DESC, "
            strsql &= "         BED.BDC_VIPBED, "
            strsql &= "         BED.BDC_ALLOWCATGCHANGE "
            strsql &= "    FROM BED, "
            strsql &= "         NURSTATION, "
            strsql &= "         ROOMTYPE, "
            strsql &= "         ROOMMASTER, "
            strsql &= "         ROOMCATEGORY "
            strsql &= "   WHERE     NURSTATION.NS_CODE = BED.NS_CODE "
            strsql &= "         AND ROOMTYPE.RT_CODE = BED.RT_CODE "
            strsql &= "         AND ROOMMASTER.RM_CODE(+) = BED.RM_CODE "
            strsql &= "         AND ROOMTYPE.RC_CODE = ROOMCATEGORY.RC_CODE(+) "
            strsql &= "      AND BED.BDC_STATUS = 'Y' "
            strsql &= "       AND BED.BDC_MHCODE = ? "
            sqlcmd.Parameters.AddWithValue("BDC_MHCODE", If(mhcode, ""))
            ' Hospital code and bed code are the only parameters, bound in this order to match the
            ' two placeholders.
            strsql &= "       AND BED.BD_CODE= ?"
            sqlcmd.Parameters.AddWithValue("BD_CODE", If(bdcode, ""))

            sqlcmd.CommandText = strsql
            Using dreader As OleDbDataReader = sqlcmd.ExecuteReader
                value.Load(dreader)
            End Using
            sqlconn.Close()
            Return value
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconn.Dispose()
        End Try
    End Function

    '' function to check patient vip status
    Public Function checkvip(ByVal ptno As String) As DataTable
        ' Reads PTC_PTTYPE for the given patient number and returns it as a DataTable.
        ' Interpreting the type value, for example as VIP, is left to the caller, which receives
        ' an empty table when the patient number does not exist.
        Dim objsettings As New AppSettings
        Dim strsql As String = ""
        Dim sqlconn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        Dim value As New DataTable
        Try
            sqlconn.ConnectionString = objsettings.GetConnectionString
            sqlconn.Open()

            sqlcmd.Connection = sqlconn

            ' pt_no is the only filter, so the result is not limited by hospital code.
            strsql = " select ptc_pttype from patient where pt_no= ? "
            sqlcmd.Parameters.AddWithValue("PT_NO", If(ptno, ""))

            sqlcmd.CommandText = strsql
            Using dreader As OleDbDataReader = sqlcmd.ExecuteReader
                value.Load(dreader)
            End Using
            sqlconn.Close()
            Return value
        Catch ex As Exception
            objsettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active doctors that are also active in DOCTOR_MULTI for the hospital code, optionally
    ''' filtered by a contains-match on name, and returns at most 50 rows.
    ''' </summary>
    Public Function GetMultiDoctor(ByVal mhcode As String, ByVal searchval As String) As DataTable
        Dim objsettings As New AppSettings
        Dim strsql As String = ""
        Dim sqlconn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        Dim mddt As New DataTable
        Try
            sqlconn.ConnectionString = objsettings.GetConnectionString
            sqlconn.Open()

            strsql = "   SELECT  DOCTOR.DO_CODE,DOCTOR.DOC_NAME, "
            strsql &= "    DOCTOR.DOC_ALIAS ,doc_qual  "
            strsql &= "    FROM DOCTOR , DOCTOR_MULTI    "
            strsql &= "    wHERE  DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE  "
            strsql &= "     and    DOCTOR_MULTI.MH_CODE= ? "
            sqlcmd.Parameters.AddWithValue("MH_CODE", If(mhcode, ""))
            strsql &= "     and    DOCTOR.DOC_STATUS = 'Y'  "
            strsql &= "     and    DOCTOR_MULTI.DOC_STATUS = 'Y'   "

            ' Trim means a search of only spaces adds no name filter.
            If searchval.Trim.Length > 0 Then
                strsql &= " And upper(DOCTOR.DOC_NAME) like '%' || ? || '%'"
                sqlcmd.Parameters.AddWithValue("DOC_NAME", searchval.ToUpper())
            End If
            strsql &= "     ORDER BY DOCTOR.DOC_ORDER ,DOCTOR.DOC_NAME ASC "
            ' The limit is applied outside the ordered subquery because Oracle assigns ROWNUM
            ' before ORDER BY within the same query. Wrapping it keeps the first 50 doctors by
            ' DOC_ORDER and then name, not 50 arbitrary rows that are sorted afterwards.
            strsql = "SELECT * FROM (" & strsql & ") WHERE ROWNUM <= 50"
            sqlcmd.Connection = sqlconn
            sqlcmd.CommandText = strsql
            Using dreader As OleDbDataReader = sqlcmd.ExecuteReader
                mddt.Load(dreader)
            End Using
            sqlconn.Close()
            Return mddt
        Catch ex As Exception
            ' As in the other lookups, a failure is logged and Nothing is returned instead of a
            ' table.
            objsettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            sqlconn.Dispose()
        End Try

    End Function

End Class    'end of  class IPAdmissionDAL
