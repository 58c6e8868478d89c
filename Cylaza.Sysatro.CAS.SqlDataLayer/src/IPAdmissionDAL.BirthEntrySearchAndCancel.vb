' Reads birth-register entries and related patient, doctor, bed and room data through OleDb
' queries written in Oracle SQL (NVL, to_char, initcap, ROWNUM and (+) outer joins), and deletes a
' birth entry. Each method opens its own connection from AppSettings.GetConnectionString, binds
' values to positional ? markers, loads the rows into a new DataTable, and disposes the command
' and connection in Finally. On any exception, the method logs a message with the class name,
' method name and request URL through Appset.SaveTextToFile and returns Nothing, so callers must
' test for Nothing instead of catching exceptions. No state is shared between methods, and they
' can be called in any order. CancelBirthEntry is the only method that writes; it runs its four
' deletes in one transaction.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns the patient's address lines, year age, name, codes, sex, mobile number and the name
    ''' of the doctor linked through PTC_LADOCODE. A Nothing ptno is bound as an empty string, so
    ''' the query still runs. The method returns Nothing on error and a DataTable, possibly empty,
    ''' on success.
    ''' </summary>
    Public Function GetPatientOPDetails(ByVal ptno As String) As DataTable

        Dim Appset As New AppSettings
        Dim dTable As DataTable
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim strSql As String = ""
        dTable = New DataTable()
        Try

            objConnection.ConnectionString = Appset.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strSql = strSql & "SELECT Patient.PTC_LOADD1, "
            strSql = strSql & "  Patient.PTC_LOADD2, "
            strSql = strSql & "  Patient.PTC_LOADD3, "
            strSql = strSql & "  Patient.PTC_LOADD4, "
            strSql = strSql & "  Patient.ptn_yearage, "
            strSql = strSql & "  Patient.PTC_PTNAME, "
            strSql = strSql & "  Patient.RL_CODE, "
            strSql = strSql & "  Patient.PT_CODE, "
            strSql = strSql & "  Patient.RG_CODE, "
            strSql = strSql & "  Patient.PTC_TYPE, "
            strSql = strSql & "  Patient.PTC_SEX, "
            strSql = strSql & "  Patient.PTC_MOBILE, "
            strSql = strSql & "  Doctor.DOC_NAME "
            strSql = strSql & "FROM patient,Doctor "
            strSql = strSql & "WHERE Patient.pt_no = ? "
            ' The (+) marks Doctor as the optional side of an Oracle outer join, so a patient with
            ' no matching doctor code is still returned, with DOC_NAME null.
            strSql = strSql & " And patient.PTC_LADOCODE = Doctor.DO_CODE(+) "

            objCommand.CommandText = strSql
            ' OleDb ignores parameter names and binds by position, so each AddWithValue must come
            ' in the same order as the ? markers in the text.
            objCommand.Parameters.AddWithValue("?", If(ptno, ""))

            ' Load reads the whole result into the table before the Using block disposes the
            ' reader, so the returned table stays usable after the connection is closed in
            ' Finally.
            Using objReader As OleDbDataReader = objCommand.ExecuteReader()
                dTable.Load(objReader)
            End Using
            Return dTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing here rather than an empty table, which keeps a failed query
            ' distinct from a query that found no rows.
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the code and alias of every roomtype row, with no filter and no ORDER BY, so the
    ''' database decides the row order. On failure the error is logged and Nothing is returned.
    ''' </summary>
    Function GetRoomType() As DataTable
        Dim Appset As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim strSql As String = ""
        Dim dTable As DataTable
        dTable = New DataTable()
        Try
            objConnection.ConnectionString = Appset.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strSql = " select RT_CODE,RTC_ALIAS from roomtype "
            objCommand.CommandText = strSql
            Using objReader As OleDbDataReader = objCommand.ExecuteReader()
                dTable.Load(objReader)
            End Using
            Return dTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active beds for one MhCode, optionally limited to one room type, with nurse-station
    ''' and room-type aliases, sorted by bed number. The parameters are added as the SQL grows, so
    ''' the MhCode value always binds to the first ? and roomTypeCode, when present, to the second.
    ''' </summary>
    Public Function GetBedDetails(ByVal roomTypeCode As String, ByVal MhCode As String, ByVal Sql As String) As DataTable
        Dim Appset As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim strSql As String = ""
        Dim dTable As DataTable
        dTable = New DataTable()
        Try
            objConnection.ConnectionString = Appset.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            strSql = "   SELECT BED.BD_CODE, "
            strSql = strSql & "         BED.BDC_NO, "
            strSql = strSql & "         NURSTATION.NSC_ALIAS, "
            strSql = strSql & "         ROOMTYPE.RTC_ALIAS, "
            strSql = strSql & "         BED.BDC_OCCUP, "
            ' NVL turns a null BDC_HOUR into 'N', so callers always see a value in that column.
            strSql = strSql & "         NVL (BED.BDC_HOUR, 'N') BDC_HOUR, "
            strSql = strSql & "         BED.BDC_MINHOUR, "
            ' This is a constant empty literal column, not read from any table, so every row has
            ' the same value in this position.
            strSql = strSql & "         '', "
            strSql = strSql & "         ROOMTYPE.RC_CODE, "
            strSql = strSql & "         BED.BDC_ALLOWCATGCHANGE "
            strSql = strSql & "    FROM BED, NURSTATION, ROOMTYPE "
            strSql = strSql & "   WHERE     (NURSTATION.NS_CODE = BED.NS_CODE) "
            strSql = strSql & "         AND (ROOMTYPE.RT_CODE = BED.RT_CODE) "
            ' Beds whose BDC_STATUS is anything other than 'Y', including null, are left out.
            strSql = strSql & "      AND ( (BED.BDC_STATUS = 'Y')) "
            strSql = strSql & "         AND BED.BDC_MHCODE = ? "
            objCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            ' In Visual Basic, the <> operator treats Nothing as equal to "". A roomTypeCode of ""
            ' or Nothing therefore skips the filter and returns every room type. For example, "R1"
            ' adds AND BED.RT_CODE=? and binds "R1" as the second parameter.
            If roomTypeCode <> "" Then
                strSql = strSql & "      AND BED.RT_CODE=? "
                objCommand.Parameters.AddWithValue("?", roomTypeCode)
            End If
            strSql = strSql & "ORDER BY BED.BDC_NO ASC "

            objCommand.CommandText = strSql

            Using objReader As OleDbDataReader = objCommand.ExecuteReader()
                dTable.Load(objReader)
            End Using
            Return dTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches birth-register entries for one MhCode and joins each entry to its patient row. The
    ''' filter argument is raw SQL appended after the join condition, so it must begin with its own
    ''' AND and must not contain ? markers, because only one parameter is bound. A Nothing filter
    ''' makes filter.Length throw, and the Catch then turns that into a Nothing result.
    ''' </summary>
    Public Function SearchBirthEntry(ByVal HoCode As String, ByVal filter As String) As DataTable
        Dim Appset As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim strSql As String = ""
        Dim dTable As DataTable
        dTable = New DataTable()
        Try
            objConnection.ConnectionString = Appset.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection
            ' initcap lowers every letter except the first of each word, after the salutation
            ' alias, a dot and the name are joined. For example, alias 'MRS' with name 'ABC XYZ'
            ' gives 'Mrs.Abc Xyz'. If no salutation matches, Oracle's || treats the null as empty,
            ' giving '.Abc Xyz'. BRD_DATE comes back as dd/MM/yyyy text, not as a date.
            strSql = " SELECT  BIRTHREGMAST.PT_NO,initcap((select SALUTATION.SAC_ALIAS from salutation where salutation.sa_code = patient.sa_code) || '.' || BIRTHREGMAST.PTC_PTNAME) PTC_PTNAME ,BIRTHREGMAST.BRC_HUSBAND , " & _
            " BIRTHREGMAST.BR_SLNO, to_char(BIRTHREGMAST.BRD_DATE,'dd/MM/yyyy')BRD_DATE,BIRTHREGMAST.ip_no  " & _
            " FROM BIRTHREGMAST,patient WHERE BIRTHREGMAST.BRC_MHCODE = ? "
            objCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            strSql = strSql + " And patient.pt_no = birthregmast.pt_no "
            If filter.Length > 0 Then
                strSql = strSql & filter
            End If
            ' The qualified column refers to the stored date, not the formatted text alias, so
            ' entries sort chronologically with the newest first.
            strSql = strSql & " ORDER BY BIRTHREGMAST.BRD_DATE desc "
            objCommand.CommandText = strSql
            Using objReader As OleDbDataReader = objCommand.ExecuteReader()
                dTable.Load(objReader)
            End Using

            Return dTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one birth entry by serial number: its rows in BRITHREGDOC, STILLBRITHREGDETL and
    ''' brithregdetl first, and the birthregmast row last. It returns True, boxed as Object, after
    ''' commit, and Nothing after an error. Row counts are overwritten and never checked, so a
    ''' serial number that matches nothing still returns True.
    ''' </summary>
    Public Function CancelBirthEntry(ByVal slNo As String) As Object
        Dim Appset As New AppSettings
        Dim dTable As DataTable
        Dim objConnection As New OleDbConnection
        Dim objTransaction As OleDbTransaction = Nothing
        Dim objCommand As New OleDbCommand
        Dim objConnection1 As New OleDbConnection
        Dim strSql As String = ""
        dTable = New DataTable()
        Dim sqlResult As Integer = 0
        Try
            ' All four statements run on objConnection1 and share one transaction, so either every
            ' delete is committed or none is.
            objConnection1.ConnectionString = Appset.GetConnectionString()
            objConnection1.Open()
            objCommand.Connection = objConnection1

            objTransaction = objConnection1.BeginTransaction
            objCommand.Transaction = objTransaction
            ' The single parameter is added once and reused, because each of the four statements
            ' below has exactly one ? marker, for BR_SLNO. Adding a second ? to any of them would
            ' need another parameter.
            objCommand.Parameters.AddWithValue("?", If(slNo, ""))
            strSql = "delete from BRITHREGDOC where BRITHREGDOC.BR_SLNO=?"
            objCommand.CommandText = strSql
            sqlResult = objCommand.ExecuteNonQuery()

            strSql = "delete from STILLBRITHREGDETL where STILLBRITHREGDETL.BR_SLNO=?"
            objCommand.CommandText = strSql
            sqlResult = objCommand.ExecuteNonQuery()

            strSql = "delete from brithregdetl where brithregdetl.BR_SLNO=?"
            objCommand.CommandText = strSql
            sqlResult = objCommand.ExecuteNonQuery()

            strSql = "delete from birthregmast where birthregmast.BR_SLNO=?"
            objCommand.CommandText = strSql
            sqlResult = objCommand.ExecuteNonQuery()
            ' Commit happens only after all four deletes succeed. An exception in any of them
            ' jumps to the Catch before this line.
            objTransaction.Commit()
            objConnection1.Close()
            Return True

        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' objTransaction stays Nothing if opening the connection or starting the transaction
            ' failed, so rollback is tried only once a transaction exists. Rollback undoes any
            ' deletes already run.
            If objTransaction IsNot Nothing Then
                If objTransaction IsNot Nothing Then objTransaction.Rollback()
            End If
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
            objConnection1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one birth entry together with the mother's inpatient admission, bed number, ID proof
    ''' description, salutation and admitting doctor. Both filters must match: IpNo binds first and
    ''' slNo second, matching the order of the ? markers. A Nothing IpNo makes Trim throw, and the
    ''' Catch turns that into a Nothing result.
    ''' </summary>
    Public Function loadBirthPatientDetails(ByVal slNo As String, ByVal IpNo As String) As Object
        Dim Appset As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim strSql As String = ""
        Dim dTable As DataTable
        dTable = New DataTable()
        Try
            objConnection.ConnectionString = Appset.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection

            strSql = "  SELECT to_char(BIRTHREGMAST.BRD_DATE,'dd/MM/yyyy')DRD_DATE ,  "
            ' ' 'type and ' 'still are constant single-space columns named type and still, so the
            ' result carries those column names without reading any table.
            strSql = strSql & "           BIRTHREGMAST.PT_NO , " _
            & " BIRTHREGMAST.PTC_PTNAME , " _
            & " BIRTHREGMAST.PTC_LOADD1 , " _
            & " BIRTHREGMAST.PTC_LOADD2 , " _
            & " BIRTHREGMAST.PTC_LOADD3 , " _
            & " BIRTHREGMAST.PTC_LOADD4 , " _
            & " BIRTHREGMAST.BRN_AGE ,  birthregmast.bd_code,   " _
            & " BIRTHREGMAST.BRC_HUSBAND , " _
            & " BIRTHREGMAST.BRN_TOTAL , " _
            & " BIRTHREGMAST.BRN_LIVE , " _
            & " BIRTHREGMAST.BR_SLNO   ,to_char(BIRTHREGMAST.BRD_REPORTDT,'dd/MM/yyyy') BRD_REPORTDT," _
            & "    BIRTHREGMAST.IP_NO ,  " _
            & " ' 'type,  " _
            & " ' 'still, " _
            & "  BIRTHREGMAST.BRC_MHCODE,BIRTHREGMAST.BRC_REGNO,BIRTHREGMAST.BRC_INFORMEDBY  ,  IPADMISS.PT_CODE," _
            & " BIRTHREGMAST.BRN_PREGDURATION, " _
            & "    IPADMISS.RL_CODE,IPADMISS.PTC_TYPE,  " _
            & "    IPADMISS.RG_CODE,BED.BDC_NO,IPADMISS.ID_CODE,IPADMISS.IPC_IDNUMBER," _
            & "IPADMISS.ID_CODE,  " _
            & "  IDPROOFS.IDC_DESC,  " _
            & "  IPADMISS.IPC_IDNUMBER,SALUTATION.SAC_ALIAS,BIRTHREGMAST.BR_SLNO, IPADMISS.DO_CODE,DOCTOR.DOC_NAME " _
            & " " _
            & "  FROM IPADMISS,BIRTHREGMAST,bed,idproofs,salutation,DOCTOR      " _
            & " WHERE BED.BD_CODE(+)=BIRTHREGMAST.BD_CODE  and " _
            & " IPADMISS.PT_NO(+)= BIRTHREGMAST.PT_NO and " _
            & " IPADMISS.ID_CODE=IDPROOFS.ID_CODE(+) and "
            strSql = strSql & " ipadmiss.ip_no=? and"
            objCommand.Parameters.AddWithValue("?", IpNo.Trim())
            ' The salutation and doctor joins have no (+), so an admission whose SA_CODE or
            ' DO_CODE has no match returns no row at all.
            strSql = strSql & " SALUTATION.SA_CODE=IPADMISS.SA_CODE and "
            strSql = strSql & "  DOCTOR.DO_CODE = IPADMISS.DO_CODE AND " & "   (BIRTHREGMAST.BR_SLNO = ?) "
            objCommand.Parameters.AddWithValue("?", If(slNo, ""))
            objCommand.CommandText = strSql
            Using objReader As OleDbDataReader = objCommand.ExecuteReader()
                dTable.Load(objReader)
            End Using

            Return dTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads one birth entry with codes taken from the patient table instead of an admission, for
    ''' entries looked up without an inpatient number. It returns Nothing on error and a DataTable
    ''' on success.
    ''' </summary>
    Public Function loadBirthPatientOPDetails(ByVal slNo As String) As Object
        Dim Appset As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim strSql As String = ""
        Dim dTable As DataTable
        dTable = New DataTable()
        Try
            objConnection.ConnectionString = Appset.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection

            strSql = strSql & "SELECT TO_CHAR(BIRTHREGMAST.BRD_DATE,'dd/MM/yyyy')DRD_DATE , "
            strSql = strSql & "  BIRTHREGMAST.PT_NO , "
            strSql = strSql & "  BIRTHREGMAST.PTC_PTNAME , "
            strSql = strSql & "  BIRTHREGMAST.PTC_LOADD1 , "
            strSql = strSql & "  BIRTHREGMAST.PTC_LOADD2 , "
            strSql = strSql & "  BIRTHREGMAST.PTC_LOADD3 , "
            strSql = strSql & "  BIRTHREGMAST.PTC_LOADD4 , "
            strSql = strSql & "  BIRTHREGMAST.BRN_AGE , "
            strSql = strSql & "  BIRTHREGMAST.bd_code, "
            strSql = strSql & "  BIRTHREGMAST.BRC_HUSBAND , "
            strSql = strSql & "  BIRTHREGMAST.BRN_TOTAL , "
            strSql = strSql & "  BIRTHREGMAST.BRN_LIVE , "
            strSql = strSql & "  BIRTHREGMAST.BR_SLNO , "
            strSql = strSql & "  TO_CHAR(BIRTHREGMAST.BRD_REPORTDT,'dd/MM/yyyy') BRD_REPORTDT, "
            strSql = strSql & "  ' 'type, "
            strSql = strSql & "  ' 'still, "
            strSql = strSql & "  BIRTHREGMAST.BRC_MHCODE, "
            strSql = strSql & "  BIRTHREGMAST.BRC_REGNO, "
            strSql = strSql & "  BIRTHREGMAST.BRC_INFORMEDBY , "
            strSql = strSql & "  patient.PT_CODE, "
            strSql = strSql & "  patient.RL_CODE, "
            strSql = strSql & "  patient.RG_CODE, "
            strSql = strSql & "  BIRTHREGMAST.BRN_PREGDURATION, "
            strSql = strSql & "  patient.SA_CODE, "
            strSql = strSql & "  BIRTHREGMAST.BR_SLNO, "
            ' No doctor table is joined, so DOC_NAME is a constant single space, which gives this
            ' result the same column name as loadBirthPatientDetails.
            strSql = strSql & "  ' 'DOC_NAME "
            strSql = strSql & "FROM BIRTHREGMAST, "
            strSql = strSql & "  patient, "
            ' SALUTATION adds no columns to the result, but its inner join drops any entry whose
            ' patient has an SA_CODE with no salutation row.
            strSql = strSql & "  SALUTATION "
            strSql = strSql & "WHERE (BIRTHREGMAST.BR_SLNO = ?) "
            objCommand.Parameters.AddWithValue("?", If(slNo, ""))
            strSql = strSql & "AND patient.pt_no           = BIRTHREGMAST.pt_no "
            strSql = strSql & "AND SALUTATION.SA_CODE      = patient.SA_CODE"
            objCommand.CommandText = strSql
            Using objReader As OleDbDataReader = objCommand.ExecuteReader()
                dTable.Load(objReader)
            End Using

            Return dTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per child recorded in BRITHREGDETL for the serial number, with patient,
    ''' admission, admission-reason and obstetric lookup descriptions. Outer joins keep a child row
    ''' even when its patient, admission, reason or salutation is missing. The method returns
    ''' Nothing on error and a DataTable on success.
    ''' </summary>
    Public Function loadChildDetails(ByVal slNo As String) As DataTable
        Dim Appset As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim strSql As String = ""
        Dim dTable As DataTable
        dTable = New DataTable()
        Try

            objConnection.ConnectionString = Appset.GetConnectionString()
            objConnection.Open()

            objCommand.Connection = objConnection
            ' ROWNUM numbers rows 1, 2, 3 in fetch order. With no ORDER BY, which child gets which
            ' number is left to the database.
            strSql = strSql & "SELECT ROWNUM Slno, "
            strSql = strSql & "  BRITHREGDETL.pt_no Patient#, "
            strSql = strSql & "  patient.sa_code SalutCode, "
            strSql = strSql & "  SALUTATION.SAC_ALIAS Salut, "
            strSql = strSql & "  patient.ptc_ptname Name, "
            strSql = strSql & "  BRITHREGDETL.BRC_SEX Sex, "
            ' The 'hh:mi:ss AM' mask gives 12-hour time, so a birth at 14:05:09 shows as 02:05:09
            ' PM. BrdOldDate repeats the same expression, so both columns start out equal.
            strSql = strSql & "  to_char(BRITHREGDETL.BRD_DATE,'dd/mm/yyyy hh:mi:ss AM') BrdDate , "
            strSql = strSql & "  to_char(BRITHREGDETL.BRD_DATE,'dd/mm/yyyy hh:mi:ss AM') BrdOldDate , "
            strSql = strSql & "  BRITHREGDETL.RS_CODE AdmReason, "
            strSql = strSql & "  BRITHREGDETL.RS_CODE, "
            strSql = strSql & "  BRITHREGDETL.BR_SLNO, "
            strSql = strSql & "  BRITHREGDETL.ip_no, "
            strSql = strSql & "  BRITHREGDETL.CHILD_IPNO, "
            strSql = strSql & "  BRITHREGDETL.BDC_MHCODE, "
            strSql = strSql & "  ADMNREASON.RSC_DESC AdmType, "
            ' The columns from sel through AdmRtName, apart from the IPADMISS ones, are constants
            ' and are not read from any table, so every row gets the same value in them.
            strSql = strSql & "  '' sel, "
            strSql = strSql & "  IPADMISS.BD_CODE, "
            strSql = strSql & "  IPADMISS.DO_CODE AdmDoctor, "
            strSql = strSql & "  IPADMISS.IPC_ADMITTYPCODE AdmissionType, "
            strSql = strSql & "  IPADMISS.IPC_DIAGNOSIS AdmDiagnosis, "
            strSql = strSql & "  CHILD_IPNO, "
            strSql = strSql & "  '' view_img, "
            strSql = strSql & "  TO_DATE ('', 'DD/MM/YYYY HH:MM:SS') Adm_Date, "
            strSql = strSql & "  '' AdmStatus, "
            strSql = strSql & "  '' RegStatus, "
            strSql = strSql & "  '' AdmRTCode, "
            strSql = strSql & "  '' AdmChildBDCode, "
            strSql = strSql & "  '' AdmChildBDNo, "
            strSql = strSql & "  '' AdmRcCode, "
            strSql = strSql & "  '' AdmissionTypeName, "
            strSql = strSql & "  '' AdmReasonName, "
            strSql = strSql & "  '' AdmDoctorName, "
            strSql = strSql & "  '' AdmRtName, "
            strSql = strSql & "  BRITHREGDETL.DL_CODE, "
            ' Each scalar subquery returns the description only when the lookup row has status
            ' 'Y'. An inactive or missing code gives null, and the code column beside it is still
            ' returned.
            strSql = strSql & "  (SELECT DLC_DESC "
            strSql = strSql & "  FROM DELIVERYOB "
            strSql = strSql & "  WHERE DELIVERYOB.DL_CODE=BRITHREGDETL.DL_CODE "
            strSql = strSql & "  AND DLC_STATUS          ='Y' "
            strSql = strSql & "  ) Delivery, "
            strSql = strSql & "  BRITHREGDETL.DT_CODE, "
            strSql = strSql & "  (SELECT DTC_DESC "
            strSql = strSql & "  FROM DELIVERYTYPEOB "
            strSql = strSql & "  WHERE DELIVERYTYPEOB.DT_CODE=BRITHREGDETL.DT_CODE "
            strSql = strSql & "  AND DTC_STATUS              ='Y' "
            strSql = strSql & "  ) Deltype, "
            strSql = strSql & "  BRITHREGDETL.GV_CODE, "
            strSql = strSql & "  (SELECT GVC_DESC "
            strSql = strSql & "  FROM GRAVIDA "
            strSql = strSql & "  WHERE GRAVIDA.GV_CODE=BRITHREGDETL.GV_CODE "
            strSql = strSql & "  AND GVC_STATUS       ='Y' "
            strSql = strSql & "  ) Gravida, "
            strSql = strSql & "  BRITHREGDETL.PR_CODE, "
            strSql = strSql & "  (SELECT PRC_DESC "
            strSql = strSql & "  FROM PARA "
            strSql = strSql & "  WHERE PARA.PR_CODE=BRITHREGDETL.PR_CODE "
            strSql = strSql & "  AND PRC_STATUS    ='Y' "
            strSql = strSql & "  ) Para, "
            strSql = strSql & "  BRITHREGDETL.BRN_APGARSCORE Apgarscore, "
            strSql = strSql & "  BRITHREGDETL.BRC_PRIMDELIVERY Primary, "
            ' childadmission is non-null only when an ipadmiss row exists whose ip_no equals the
            ' child's CHILD_IPNO. A CHILD_IPNO with no admission row gives null here.
            strSql = strSql & "  BRITHREGDETL.BRN_WEIGHT Weight,(select ip_no from ipadmiss where ipadmiss.ip_no=CHILD_IPNO) childadmission "
            strSql = strSql & "FROM BRITHREGDETL, "
            strSql = strSql & "  patient, "
            strSql = strSql & "  ipadmiss, "
            strSql = strSql & "  admnreason, "
            strSql = strSql & "  salutation "
            strSql = strSql & "WHERE patient.pt_no(+)    = BRITHREGDETL.pt_no "
            strSql = strSql & "AND IPADMISS.IP_NO(+)     = BRITHREGDETL.IP_NO "
            strSql = strSql & "AND ADMNREASON.RS_CODE(+) = BRITHREGDETL.RS_CODE "
            strSql = strSql & "AND BRITHREGDETL.BR_SLNO  = ? "
            objCommand.Parameters.AddWithValue("?", If(slNo, ""))
            ' The (+) on SALUTATION keeps children whose patient row is missing or has no matching
            ' salutation, with Salut returned as null.
            strSql = strSql & "AND PATIENT.SA_CODE       =SALUTATION.SA_CODE(+)"

            objCommand.CommandText = strSql
            Using objReader As OleDbDataReader = objCommand.ExecuteReader()
                dTable.Load(objReader)
            End Using
            Return dTable

        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function


End Class
