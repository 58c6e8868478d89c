' Loads operation notes for one patient in the session's hospital code. Each note row is flattened
' with descriptions from its lookup tables and with the name of the doctor in PREP_BY.
' GetOperationNotesFormate2 builds the query text and its positional parameters together. It adds
' optional filters for DO_CODE, IP_NO and an upper OT_DATE bound, and returns a DataTable, or
' Nothing on failure.
Imports System
Imports System.Web
Imports System.Data
Imports System.Data.OracleClient
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports Cylaza.Sysatro.CAS.Core
Imports System.DateTime

Partial Public Class OperationNotesDAL

    ''' <summary>
    ''' PatientNo is always applied, while DoCode and IpNo filter only when non-empty. optdate
    ''' filters only when it differs from Nothing, which for a DateTime is DateTime.MinValue. The
    ''' hospital code is not an argument; it is read from Session("HoCode").
    ''' </summary>
    Public Function GetOperationNotesFormate2(ByVal PatientNo As String, Optional ByVal DoCode As String = "", Optional ByVal IpNo As String = "", Optional ByVal optdate As DateTime = Nothing) As System.Data.DataTable
        Dim dt As New DataTable
        Dim _appSettings As New AppSettings
        Dim cmd As New OleDbCommand()
        Dim oleDbConnection As New OleDbConnection()
        Dim sSQLString As String = ""
        Try
            oleDbConnection.ConnectionString = _appSettings.GetConnectionString()
            oleDbConnection.Open()
            cmd.Connection = oleDbConnection
            ''Get user name of clinical module 
            sClinicalUser = _appSettings.GetClinicalUser()
            sSQLString = " SELECT  "
            sSQLString = sSQLString & "OPERATIONNOTES.OTNOTE_CODE,OPERATIONNOTES.OT_DATE, OPERATIONNOTES.OTSTARTTIME, OPERATIONNOTES.OTENDTIME, OPERATIONNOTES.ESTBLOODLOSS, OPERATIONNOTES.BLOODTRUNITS,"
            sSQLString = sSQLString & "OPERATIONNOTES.BG_ALIAS, OPERATIONNOTES.SENTOBIOPSYYESNO,OPERATIONNOTES.STARTTOUNIQUET, OPERATIONNOTES.ENDTOURNIQUET,OPERATIONNOTES.DESC_PROC,"
            sSQLString = sSQLString & "OPERATIONNOTES.OPER_FINDINGS,OPERATIONNOTES.DRAIN_NO, OPERATIONNOTES.SUTUREDTOSKINYESNO, OPERATIONNOTES.SPONGECHECKYESNO, OPERATIONNOTES.FROZENSECTIONYESNO,"
            sSQLString = sSQLString & "OPERATIONNOTES.CULTUREYESNO, OPERATIONNOTES.OTHERADV, OPERATIONNOTES.REMARKS, OPERATIONNOTES.FATPADDN,OPERATIONNOTES.KLEBISHDN, OPERATIONNOTES.PATELLARDN,"
            sSQLString = sSQLString & "OPERATIONNOTES.LATERALRELDN,OPERATIONNOTES.GUTTERSDN, OPERATIONNOTES.ACLDN, OPERATIONNOTES.LATERALMENIDN,OPERATIONNOTES.LOOSEDN,"
            sSQLString = sSQLString & "OPERATIONNOTES.TOURNIQUETDURN, OPERATIONNOTES.ADMBED, OPERATIONNOTES.POSTOPER, OPERATIONNOTES.APPROACHINCISION, OPERATIONNOTES.OPRPROCEDURE, "
            sSQLString = sSQLString & "OPERATIONNOTES.PREOPER, OPERATIONNOTES.TOURNIQUET, OPERATIONNOTES.COURSESURG, "
            sSQLString = sSQLString & "OTTABLE.OT_DESC, "
            sSQLString = sSQLString & "INTRAOPERATIVE.INTRA_DESC, POSITION.POS_DESC, "
            sSQLString = sSQLString & "DRESSMAST.DRES_DESC, DRAINTYPEMAST.DRAINTYPE_DESC, SPECIMENMAST.SPECI_DESC,POSTOPRECOVER.RECOVER_DESC,OPERATIONNOTES.INTRA_CODE,OPERATIONNOTES.POS_CODE,"
            sSQLString = sSQLString & "OPERATIONNOTES.DRES_CODE,OPERATIONNOTES.DRAINTYPE_CODE,OPERATIONNOTES.RECOVER_CODE,OPERATIONNOTES.RT_CODE,OPERATIONNOTES.SPECI_CODE,OPERATIONNOTES.PREP_BY,"
            sSQLString = sSQLString & "OPERATIONNOTES.FATPAD,OPERATIONNOTES.KLEBISH,OPERATIONNOTES.PATELLAR,OPERATIONNOTES.LATERALREL,OPERATIONNOTES.GUTTERS,OPERATIONNOTES.ACL,OPERATIONNOTES.LATERALMENI,OPERATIONNOTES.LOOSE,rtc_desc,Doc_Name,OPERATIONNOTES.ot_code,OPERATIONNOTES.DO_CODE, "
            sSQLString = sSQLString & "OPERATIONNOTES.ONN_SpongeCount,OPERATIONNOTES.ONC_SpongeWhome ,OPERATIONNOTES.ONC_POSTOPINSTRUCTIONS,OPERATIONNOTES.OPIP "
            sSQLString = sSQLString & "FROM "
            ' sClinicalUser is concatenated directly before each table name with no separator, so
            ' any schema qualifier and its dot must be part of that value. roomtype and Doctor get
            ' no prefix.
            sSQLString = sSQLString & "" & sClinicalUser & "OPERATIONNOTES, "
            sSQLString = sSQLString & "" & sClinicalUser & "OTTABLE, "
            sSQLString = sSQLString & "" & sClinicalUser & "INTRAOPERATIVE, "
            sSQLString = sSQLString & "" & sClinicalUser & "POSITION, "
            sSQLString = sSQLString & "" & sClinicalUser & "DRESSMAST, "
            sSQLString = sSQLString & "" & sClinicalUser & "DRAINTYPEMAST, "
            sSQLString = sSQLString & "" & sClinicalUser & "SPECIMENMAST, "
            sSQLString = sSQLString & "" & sClinicalUser & "POSTOPRECOVER,roomtype,Doctor "
            sSQLString = sSQLString & "WHERE "
            ' The Oracle (+) outer joins keep a note whose lookup code is null or unmatched, and
            ' its description columns then come back null.
            sSQLString = sSQLString & "OPERATIONNOTES.OT_CODE = OTTABLE.OT_CODE(+) AND "
            sSQLString = sSQLString & "OPERATIONNOTES.INTRA_CODE = INTRAOPERATIVE.INTRA_CODE(+) AND "
            sSQLString = sSQLString & "OPERATIONNOTES.POS_CODE = POSITION.POS_CODE(+) AND "
            sSQLString = sSQLString & "OPERATIONNOTES.DRES_CODE = DRESSMAST.DRES_CODE(+) AND "
            sSQLString = sSQLString & "OPERATIONNOTES.DRAINTYPE_CODE = DRAINTYPEMAST.DRAINTYPE_CODE(+) AND "
            sSQLString = sSQLString & "OPERATIONNOTES.SPECI_CODE = SPECIMENMAST.SPECI_CODE(+) AND "
            sSQLString = sSQLString & "OPERATIONNOTES.RECOVER_CODE = POSTOPRECOVER.RECOVER_CODE(+) And "
            sSQLString = sSQLString & "OPERATIONNOTES.RT_CODE = roomtype.RT_CODE(+) And "
            ' Doctor joins on PREP_BY, so Doc_Name is the PREP_BY doctor's name, not that of
            ' OPERATIONNOTES.DO_CODE.
            sSQLString = sSQLString & "OPERATIONNOTES.PREP_BY = doctor.do_code(+) And "

            ' Each ? is followed at once by its parameter because OleDb binds by position. For
            ' example, with DoCode set and IpNo empty, the values bind as PT_NO, ONC_MHCODE,
            ' DO_CODE.
            sSQLString = sSQLString & "OPERATIONNOTES.PT_NO= ? And "
            cmd.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))
            sSQLString = sSQLString + "OPERATIONNOTES.ONC_MHCODE = ? "
            ' CStr of a missing session entry gives Nothing, which If turns into ''. Oracle
            ' compares that as null, so no rows match.
            cmd.Parameters.AddWithValue("ONC_MHCODE", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            If DoCode <> "" Then
                sSQLString = sSQLString & "and OPERATIONNOTES.DO_CODE= ? "
                cmd.Parameters.AddWithValue("DO_CODE", DoCode)
            End If
            If IpNo <> "" Then
                sSQLString = sSQLString & " And OPERATIONNOTES.IP_NO= ? "
                cmd.Parameters.AddWithValue("IP_NO", IpNo)
            End If

            If optdate <> Nothing Then
                ' The date is embedded as a literal rather than a parameter. It is formatted with
                ' the invariant culture so the server locale cannot reorder day and month. to_date
                ' without a time yields midnight, so notes stamped later on that day are excluded.
                sSQLString = sSQLString & "   AND   OPERATIONNOTES.OT_DATE <=to_date('" & optdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"

            End If

            ''Get data from data reader with table load
            cmd.CommandText = sSQLString
            ' There is no ORDER BY, so row order is whatever Oracle returns.
            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt

            ''Exception will be catch here.
        Catch ex As Exception
            ' Logs the class, method, message and request RawUrl, then swallows the exception. The
            ' method returns Nothing rather than an empty table.
            _appSettings.SaveTextToFile("Method : " + _
                                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + _
                                   System.Reflection.MethodBase.GetCurrentMethod().Name + _
                                   " , Exception: " + _
                                   ex.Message + " Exception Path : " + _
                                   HttpContext.Current.Request.RawUrl() + " - " + _
                                   System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing the connection closes it. This is the only close on the success path,
            ' because Return dt runs inside Try.
            cmd.Dispose()
            oleDbConnection.Dispose()

        End Try
    End Function

End Class
