' Reads package-booking data for the patient portal through three independent query methods. Each
' method opens its own OleDb connection from AppSettings.GetConnectionString, binds positional '?'
' parameters and loads the reader into a DataTable. The SQL uses Oracle syntax such as NVL,
' INITCAP, TO_DATE and (+) outer joins. No state is shared between calls and no call order is
' required. On an exception, the method name, the message and the current request's raw URL go to
' AppSettings.SaveTextToFile. checkpackbook then returns its table, while the other two return
' Nothing, so callers must handle both outcomes.
Imports System.Data.OleDb
Imports System.web

Public Class PackagebookingDAL
    ''' <summary>
    ''' Returns the portal settings for one mh_code: the package-booking switch, the default outlet
    ''' and doctor codes, and the default doctor's name. The name comes from a scalar subquery, so
    ''' it is null rather than dropping the row when no doctor matches.
    ''' </summary>
    Public Function checkpackbook(ByVal mhcode As String) As DataTable
        Dim _pt As New AppSettings
        Dim dt As DataTable
        Dim mycommand As OleDbCommand
        Dim conn = New OleDbConnection
        mycommand = New OleDbCommand
        dt = New DataTable()
        Try
            conn.ConnectionString = _pt.GetConnectionString
            conn.Open()
            mycommand.Connection = conn
            Dim sb As String = " SELECT PSC_ENABLEPACKAGEBOOKING, "
            sb += "       PSC_DEFPORTALOUCODE, "
            sb += "       PSC_DEFPORTALDOCODE, "
            sb += "       (SELECT DOC_name "
            sb += "          FROM doctor "
            sb += "         WHERE doctor.do_code = portalsettings.PSC_DEFPORTALDOCODE) docname "
            sb += "  FROM portalsettings "
            sb += " WHERE mh_code = ? "
            ' OleDb binds '?' markers by position, not by name. Nothing is replaced by an empty
            ' string so the parameter always carries a value.
            mycommand.Parameters.AddWithValue("?", If(mhcode, ""))

            mycommand.CommandText = sb
            Using reader As OleDbDataReader = mycommand.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _pt.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the sibling methods, a failure returns the table created above, which may be
            ' empty or partly loaded, instead of Nothing.
            Return dt
        Finally
            mycommand.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the non-cancelled package bookings for one mh_code on one day, joined to packagemaster
    ''' for description and amount, and ordered by ptno descending.
    ''' </summary>
    Public Function get_packbookdata(ByVal mhcode As String, ByVal pdate As Date) As DataTable
        Dim _pt As New AppSettings
        Dim dt As DataTable
        Dim mycommand As OleDbCommand
        Dim conn = New OleDbConnection
        mycommand = New OleDbCommand
        dt = New DataTable()
        Try
            conn.ConnectionString = _pt.GetConnectionString
            conn.Open()
            mycommand.Connection = conn
            ' NVL shows 'New' when a booking has no pt_no. The name comes from the patient table
            ' when pt_no is set, otherwise from the portal patient matched by member and user
            ' serial numbers. Each name is prefixed with the salutation alias with its dots
            ' removed, so an alias 'Mr.' becomes 'Mr' followed by '. ', and INITCAP then
            ' capitalises each word.
            Dim sb As String = " SELECT NVL (pt_no, 'New') ptno, "
            sb += "       NVL ( "
            sb += "          (SELECT INITCAP ( "
            sb += "                     REPLACE (B1.SAC_ALIAS, '.', '') || '. ' || A1.PTC_PTNAME) "
            sb += "                     pn "
            sb += "             FROM patient A1, salutation B1 "
            sb += "            WHERE A1.pt_no = B.pt_no AND A1.sa_code = B1.sa_code), "
            sb += "          (SELECT INITCAP ( "
            sb += "                     REPLACE (D1.SAC_ALIAS, '.', '') || '. ' || C1.PTC_NAME) "
            sb += "                     pn "
            sb += "             FROM portalpatients C1, salutation D1 "
            sb += "            WHERE     C1.PPN_MEMBERSLNO = B.PPN_MEMBERSLNO "
            sb += "                  AND C1.PUN_SLNO = B.PUN_SLNO "
            sb += "                  AND C1.sa_code = D1.sa_code)) "
            sb += "          ptname, "
            sb += "       (SELECT PUC_NAME "
            sb += "          FROM portaluser "
            sb += "         WHERE portaluser.PUN_SLNO = B.PUN_SLNO) "
            sb += "          p_user, "
            sb += "       (SELECT PPC_PACKAGEPORTALNAME "
            sb += "          FROM portalpackages "
            sb += "         WHERE portalpackages.PK_CODE = B.PK_CODE) "
            sb += "          portalpackage, "
            sb += "       A.PKC_DESC, "
            sb += "       A.PKN_AMOUNT, "
            sb += "       B.PTC_NEWPATIENT, "
            sb += "       B.PBD_BOOKINGDATE, "
            sb += "       B.PUN_SLNO, "
            sb += "       B.PK_CODE, "
            sb += "       B.PBC_SLNO, "
            sb += "       B.PPN_MEMBERSLNO "
            sb += "  FROM portalpackagebookings B, packagemaster A "
            ' TO_DATE yields midnight, so the equality only matches booking dates stored without a
            ' time-of-day part.
            sb += " WHERE mh_code = ? AND A.PK_CODE = B.PK_CODE and PBD_BOOKINGDATE=TO_DATE(?, 'dd/MM/yyyy') AND PBC_CANCEL='N' order by ptno desc "
            mycommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ' In a .NET custom format '/' is replaced by the culture's date separator.
            ' InvariantCulture keeps it a literal '/' so the text fits the 'dd/MM/yyyy' mask given
            ' to TO_DATE.
            mycommand.Parameters.AddWithValue("?", pdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            mycommand.CommandText = sb
            Using reader As OleDbDataReader = mycommand.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _pt.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mycommand.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetches a portal patient's details together with the department of the given doctor. The
    ''' doctor tables are not joined to the patient, so each matching patient row is paired with
    ''' that doctor's department. The (+) joins keep the doctor when it has no speciality or
    ''' department, leaving DP_CODE and DPC_DESC null. An unknown doctor code, or a patient without
    ''' a matching salutation, returns no rows.
    ''' </summary>
    Public Function get_portalpatients(ByVal punslno As String, ByVal memslno As String, ByVal docode As String) As DataTable
        Dim _pt As New AppSettings
        Dim dt As DataTable
        Dim mycommand As OleDbCommand
        Dim conn = New OleDbConnection
        mycommand = New OleDbCommand
        dt = New DataTable()
        Try
            conn.ConnectionString = _pt.GetConnectionString
            conn.Open()
            mycommand.Connection = conn
            Dim sb As String = "  SELECT PTC_NAME, C1.sa_code,  "
            sb += "       PPN_ADDDATE,  "
            sb += "       PPC_REGMODE,  "
            sb += "       PTC_ADD1,  "
            sb += "       PTC_LOADD2,  "
            sb += "       PTC_LOADD3,  "
            sb += "       PTC_LOADD4,  "
            sb += "       PTC_CONTACT,  "
            sb += "       PTC_MOBILE,  "
            sb += "       PTC_EMAIL,  "
            sb += "       PTC_LOPHONE,  "
            sb += "       PTC_SEX,  "
            sb += "       PTC_LOPIN,  "
            sb += "       PTD_DOB,  "
            sb += "       RG_CODE,  "
            sb += "       NC_CODE , "
            sb += "       DEPARTMENT.DP_CODE , "
            sb += "       DEPARTMENT.DPC_DESC  "
            sb += "  FROM portalpatients C1, salutation D1 ,speciality,department,doctor "
            sb += " WHERE     C1.PPN_MEMBERSLNO = ?  "
            ' Each parameter is added beside the fragment holding its marker, so binding order is
            ' member serial, user serial, then doctor code. This order differs from the
            ' signature's argument order, so keep them in step when editing.
            mycommand.Parameters.AddWithValue("?", If(memslno, ""))
            sb += "       AND C1.PUN_SLNO = ?  "
            mycommand.Parameters.AddWithValue("?", If(punslno, ""))
            sb += "       AND D1.sa_code = C1.sa_code  "
            sb += "       AND DEPARTMENT.DP_CODE (+)=SPECIALITY.DP_CODE  "
            sb += "    ANd   SPECIALITY.SP_CODE (+)=DOCTOR.SP_CODE  "
            sb += "       and DOCTOR.DO_CODE =?  "
            mycommand.Parameters.AddWithValue("?", If(docode, ""))
            mycommand.CommandText = sb
            Using reader As OleDbDataReader = mycommand.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _pt.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mycommand.Dispose()
            conn.Dispose()
        End Try
    End Function
End Class
