' Reads dental exam and dental order data for one patient, visit and doctor from an Oracle
' database and returns it as DataTables. GetDentalExam runs a single OleDb query against a consult
' table whose schema prefix comes from the clinical-user setting. GetDentalOrder either joins a
' connection and transaction the caller passes in or opens its own. It loads priced order lines,
' then runs follow-up queries for each line to fill in approval, insurance and credit-limit
' columns. Both methods write any exception to the log file and return Nothing instead of
' throwing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Reflection
Imports System.Web

Partial Public Class DentalOrderingDAL
#Region "Dental Exam"


    ''' <summary>
    ''' Returns every consult row matching all four keys. The optional arguments keep their default
    ''' values and are still bound into the equality predicates, so omitting one narrows the search
    ''' rather than widening it. Chart cells come back as strings, and a null cell is replaced by
    ''' '0'.
    ''' </summary>
    Public Function GetDentalExam(ByVal PtNo As String, Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal OpnKey As Long = 0) As DataTable
        Dim AppSettings As New AppSettings
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim dtDentalExam As New DataTable
        Dim strSql As String = ""
        Try
            ' sClinicalUser is a class-level field, not a local, and it is overwritten on each
            ' call. Its value is concatenated straight onto the table name below with no dot
            ' added, so it must carry its own separator if it names a schema.
            sqlCon.ConnectionString = AppSettings.GetConnectionString()
            sqlCon.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCmd.Connection = sqlCon
            ' The chart columns come in blocks of eight, numbered 1 to 8 per prefix. Each is
            ' wrapped in nvl(...,'0') and aliased back to its own name, so the DataTable column
            ' names match the table's and readers never meet DBNull in a chart cell.
            strSql = "SELECT GI_SLNO, "
            strSql = strSql & "  OPN_KEY, "
            strSql = strSql & "  PT_NO, "
            strSql = strSql & "  VSC_SLNO, "
            strSql = strSql & "  DO_CODE, "
            strSql = strSql & "  VSD_DATE, "
            strSql = strSql & "  US_CODE, "
            strSql = strSql & "  ENT_DATE, "
            strSql = strSql & "  EDIT_DATE, "
            strSql = strSql & "  nvl(UBUC_RPOC1,'0') UBUC_RPOC1, "
            strSql = strSql & "  nvl(UBUC_RPOC2,'0') UBUC_RPOC2, "
            strSql = strSql & "  nvl(UBUC_RPOC3,'0') UBUC_RPOC3, "
            strSql = strSql & "  nvl(UBUC_RPOC4,'0') UBUC_RPOC4, "
            strSql = strSql & "  nvl(UBUC_RPOC5,'0') UBUC_RPOC5, "
            strSql = strSql & "  nvl(UBUC_RPOC6,'0') UBUC_RPOC6, "
            strSql = strSql & "  nvl(UBUC_RPOC7,'0') UBUC_RPOC7, "
            strSql = strSql & "  nvl(UBUC_RPOC8,'0') UBUC_RPOC8, "
            strSql = strSql & "  nvl(UBUC_LPOC1,'0') UBUC_LPOC1, "
            strSql = strSql & "  nvl(UBUC_LPOC2,'0') UBUC_LPOC2, "
            strSql = strSql & "  nvl(UBUC_LPOC3,'0') UBUC_LPOC3, "
            strSql = strSql & "  nvl(UBUC_LPOC4,'0') UBUC_LPOC4, "
            strSql = strSql & "  nvl(UBUC_LPOC5,'0') UBUC_LPOC5, "
            strSql = strSql & "  nvl(UBUC_LPOC6,'0') UBUC_LPOC6, "
            strSql = strSql & "  nvl(UBUC_LPOC7,'0') UBUC_LPOC7, "
            strSql = strSql & "  nvl(UBUC_LPOC8,'0') UBUC_LPOC8, "
            strSql = strSql & "  nvl(UBUC_RREC1,'0') UBUC_RREC1, "
            strSql = strSql & "  nvl(UBUC_RREC2,'0') UBUC_RREC2, "
            strSql = strSql & "  nvl(UBUC_RREC3,'0') UBUC_RREC3, "
            strSql = strSql & "  nvl(UBUC_RREC4,'0') UBUC_RREC4, "
            strSql = strSql & "  nvl(UBUC_RREC5,'0') UBUC_RREC5, "
            strSql = strSql & "  nvl(UBUC_RREC6,'0') UBUC_RREC6, "
            strSql = strSql & "  nvl(UBUC_RREC7,'0') UBUC_RREC7, "
            strSql = strSql & "  nvl(UBUC_RREC8,'0') UBUC_RREC8, "
            strSql = strSql & "  nvl(UBUC_LREC1,'0') UBUC_LREC1, "
            strSql = strSql & "  nvl(UBUC_LREC2,'0') UBUC_LREC2, "
            strSql = strSql & "  nvl(UBUC_LREC3,'0') UBUC_LREC3, "
            strSql = strSql & "  nvl(UBUC_LREC4,'0') UBUC_LREC4, "
            strSql = strSql & "  nvl(UBUC_LREC5,'0') UBUC_LREC5, "
            strSql = strSql & "  nvl(UBUC_LREC6,'0') UBUC_LREC6, "
            strSql = strSql & "  nvl(UBUC_LREC7,'0') UBUC_LREC7, "
            strSql = strSql & "  nvl(UBUC_LREC8,'0') UBUC_LREC8, "
            strSql = strSql & "  nvl(UPAL_RPOC1,'0') UPAL_RPOC1, "
            strSql = strSql & "  nvl(UPAL_RPOC2,'0') UPAL_RPOC2, "
            strSql = strSql & "  nvl(UPAL_RPOC3,'0') UPAL_RPOC3, "
            strSql = strSql & "  nvl(UPAL_RPOC4,'0') UPAL_RPOC4, "
            strSql = strSql & "  nvl(UPAL_RPOC5,'0') UPAL_RPOC5, "
            strSql = strSql & "  nvl(UPAL_RPOC6,'0') UPAL_RPOC6, "
            strSql = strSql & "  nvl(UPAL_RPOC7,'0') UPAL_RPOC7, "
            strSql = strSql & "  nvl(UPAL_RPOC8,'0') UPAL_RPOC8, "
            strSql = strSql & "  nvl(UPAL_LPOC1,'0') UPAL_LPOC1, "
            strSql = strSql & "  nvl(UPAL_LPOC2,'0') UPAL_LPOC2, "
            strSql = strSql & "  nvl(UPAL_LPOC3,'0') UPAL_LPOC3, "
            strSql = strSql & "  nvl(UPAL_LPOC4,'0') UPAL_LPOC4, "
            strSql = strSql & "  nvl(UPAL_LPOC5,'0') UPAL_LPOC5, "
            strSql = strSql & "  nvl(UPAL_LPOC6,'0') UPAL_LPOC6, "
            strSql = strSql & "  nvl(UPAL_LPOC7,'0') UPAL_LPOC7, "
            strSql = strSql & "  nvl(UPAL_LPOC8,'0') UPAL_LPOC8, "
            strSql = strSql & "  nvl(UPAL_RREC1,'0') UPAL_RREC1, "
            strSql = strSql & "  nvl(UPAL_RREC2,'0') UPAL_RREC2, "
            strSql = strSql & "  nvl(UPAL_RREC3,'0') UPAL_RREC3, "
            strSql = strSql & "  nvl(UPAL_RREC4,'0') UPAL_RREC4, "
            strSql = strSql & "  nvl(UPAL_RREC5,'0') UPAL_RREC5, "
            strSql = strSql & "  nvl(UPAL_RREC6,'0') UPAL_RREC6, "
            strSql = strSql & "  nvl(UPAL_RREC7,'0') UPAL_RREC7, "
            strSql = strSql & "  nvl(UPAL_RREC8,'0') UPAL_RREC8, "
            strSql = strSql & "  nvl(UPAL_LREC1,'0') UPAL_LREC1, "
            strSql = strSql & "  nvl(UPAL_LREC2,'0') UPAL_LREC2, "
            strSql = strSql & "  nvl(UPAL_LREC3,'0') UPAL_LREC3, "
            strSql = strSql & "  nvl(UPAL_LREC4,'0') UPAL_LREC4, "
            strSql = strSql & "  nvl(UPAL_LREC5,'0') UPAL_LREC5, "
            strSql = strSql & "  nvl(UPAL_LREC6,'0') UPAL_LREC6, "
            strSql = strSql & "  nvl(UPAL_LREC7,'0') UPAL_LREC7, "
            strSql = strSql & "  nvl(UPAL_LREC8,'0') UPAL_LREC8, "
            strSql = strSql & "  nvl(UBUCPAL_RMOB1,'0') UBUCPAL_RMOB1, "
            strSql = strSql & "  nvl(UBUCPAL_RMOB2,'0') UBUCPAL_RMOB2, "
            strSql = strSql & "  nvl(UBUCPAL_RMOB3,'0') UBUCPAL_RMOB3, "
            strSql = strSql & "  nvl(UBUCPAL_RMOB4,'0') UBUCPAL_RMOB4, "
            strSql = strSql & "  nvl(UBUCPAL_RMOB5,'0') UBUCPAL_RMOB5, "
            strSql = strSql & "  nvl(UBUCPAL_RMOB6,'0') UBUCPAL_RMOB6, "
            strSql = strSql & "  nvl(UBUCPAL_RMOB7,'0') UBUCPAL_RMOB7, "
            strSql = strSql & "  nvl(UBUCPAL_RMOB8,'0') UBUCPAL_RMOB8, "
            strSql = strSql & "  nvl(UBUCPAL_LMOB1,'0') UBUCPAL_LMOB1, "
            strSql = strSql & "  nvl(UBUCPAL_LMOB2,'0') UBUCPAL_LMOB2, "
            strSql = strSql & "  nvl(UBUCPAL_LMOB3,'0') UBUCPAL_LMOB3, "
            strSql = strSql & "  nvl(UBUCPAL_LMOB4,'0') UBUCPAL_LMOB4, "
            strSql = strSql & "  nvl(UBUCPAL_LMOB5,'0') UBUCPAL_LMOB5, "
            strSql = strSql & "  nvl(UBUCPAL_LMOB6,'0') UBUCPAL_LMOB6, "
            strSql = strSql & "  nvl(UBUCPAL_LMOB7,'0') UBUCPAL_LMOB7, "
            strSql = strSql & "  nvl(UBUCPAL_LMOB8,'0') UBUCPAL_LMOB8, "
            strSql = strSql & "  nvl(LLING_RPOC1,'0') LLING_RPOC1, "
            strSql = strSql & "  nvl(LLING_RPOC2,'0') LLING_RPOC2, "
            strSql = strSql & "  nvl(LLING_RPOC3,'0') LLING_RPOC3, "
            strSql = strSql & "  nvl(LLING_RPOC4,'0') LLING_RPOC4, "
            strSql = strSql & "  nvl(LLING_RPOC5,'0') LLING_RPOC5, "
            strSql = strSql & "  nvl(LLING_RPOC6,'0') LLING_RPOC6, "
            strSql = strSql & "  nvl(LLING_RPOC7,'0') LLING_RPOC7, "
            strSql = strSql & "  nvl(LLING_RPOC8,'0') LLING_RPOC8, "
            strSql = strSql & "  nvl(LLING_LPOC1,'0') LLING_LPOC1, "
            strSql = strSql & "  nvl(LLING_LPOC2,'0') LLING_LPOC2, "
            strSql = strSql & "  nvl(LLING_LPOC3,'0') LLING_LPOC3, "
            strSql = strSql & "  nvl(LLING_LPOC4,'0') LLING_LPOC4, "
            strSql = strSql & "  nvl(LLING_LPOC5,'0') LLING_LPOC5, "
            strSql = strSql & "  nvl(LLING_LPOC6,'0') LLING_LPOC6, "
            strSql = strSql & "  nvl(LLING_LPOC7,'0') LLING_LPOC7, "
            strSql = strSql & "  nvl(LLING_LPOC8,'0') LLING_LPOC8, "
            strSql = strSql & "  nvl(LLING_RREC1,'0') LLING_RREC1, "
            strSql = strSql & "  nvl(LLING_RREC2,'0') LLING_RREC2, "
            strSql = strSql & "  nvl(LLING_RREC3,'0') LLING_RREC3, "
            strSql = strSql & "  nvl(LLING_RREC4,'0') LLING_RREC4, "
            strSql = strSql & "  nvl(LLING_RREC5,'0') LLING_RREC5, "
            strSql = strSql & "  nvl(LLING_RREC6,'0') LLING_RREC6, "
            strSql = strSql & "  nvl(LLING_RREC7,'0') LLING_RREC7, "
            strSql = strSql & "  nvl(LLING_RREC8,'0') LLING_RREC8, "
            strSql = strSql & "  nvl(LLING_LREC1,'0') LLING_LREC1, "
            strSql = strSql & "  nvl(LLING_LREC2,'0') LLING_LREC2, "
            strSql = strSql & "  nvl(LLING_LREC3,'0') LLING_LREC3, "
            strSql = strSql & "  nvl(LLING_LREC4,'0') LLING_LREC4, "
            strSql = strSql & "  nvl(LLING_LREC5,'0') LLING_LREC5, "
            strSql = strSql & "  nvl(LLING_LREC6,'0') LLING_LREC6, "
            strSql = strSql & "  nvl(LLING_LREC7,'0') LLING_LREC7, "
            strSql = strSql & "  nvl(LLING_LREC8,'0') LLING_LREC8, "

            ' The same eight-per-block pattern continues for the remaining prefixes. New chart
            ' columns must go above the POC_MHCODE line, because the entry just before FROM must
            ' not end in a comma.
            strSql = strSql & "  nvl(LBUC_RPOC1,'0') LBUC_RPOC1,"
            strSql = strSql & "  nvl(LBUC_RPOC2,'0') LBUC_RPOC2,"
            strSql = strSql & "  nvl(LBUC_RPOC3,'0') LBUC_RPOC3,"
            strSql = strSql & "  nvl(LBUC_RPOC4,'0') LBUC_RPOC4,"
            strSql = strSql & "  nvl(LBUC_RPOC5,'0') LBUC_RPOC5,"
            strSql = strSql & "  nvl(LBUC_RPOC6,'0') LBUC_RPOC6,"
            strSql = strSql & "  nvl(LBUC_RPOC7,'0') LBUC_RPOC7,"
            strSql = strSql & "  nvl(LBUC_RPOC8,'0') LBUC_RPOC8,"
            strSql = strSql & "  nvl(LBUC_LPOC1,'0') LBUC_LPOC1,"
            strSql = strSql & "  nvl(LBUC_LPOC2,'0') LBUC_LPOC2,"
            strSql = strSql & "  nvl(LBUC_LPOC3,'0') LBUC_LPOC3,"
            strSql = strSql & "  nvl(LBUC_LPOC4,'0') LBUC_LPOC4,"
            strSql = strSql & "  nvl(LBUC_LPOC5,'0') LBUC_LPOC5,"
            strSql = strSql & "  nvl(LBUC_LPOC6,'0') LBUC_LPOC6,"
            strSql = strSql & "  nvl(LBUC_LPOC7,'0') LBUC_LPOC7,"
            strSql = strSql & "  nvl(LBUC_LPOC8,'0') LBUC_LPOC8,"
            strSql = strSql & "  nvl(LBUC_RREC1,'0') LBUC_RREC1,"
            strSql = strSql & "  nvl(LBUC_RREC2,'0') LBUC_RREC2,"
            strSql = strSql & "  nvl(LBUC_RREC3,'0') LBUC_RREC3,"
            strSql = strSql & "  nvl(LBUC_RREC4,'0') LBUC_RREC4,"
            strSql = strSql & "  nvl(LBUC_RREC5,'0') LBUC_RREC5,"
            strSql = strSql & "  nvl(LBUC_RREC6,'0') LBUC_RREC6,"
            strSql = strSql & "  nvl(LBUC_RREC7,'0') LBUC_RREC7,"
            strSql = strSql & "  nvl(LBUC_RREC8,'0') LBUC_RREC8,"
            strSql = strSql & "  nvl(LBUC_LREC1,'0') LBUC_LREC1,"
            strSql = strSql & "  nvl(LBUC_LREC2,'0') LBUC_LREC2,"
            strSql = strSql & "  nvl(LBUC_LREC3,'0') LBUC_LREC3,"
            strSql = strSql & "  nvl(LBUC_LREC4,'0') LBUC_LREC4,"
            strSql = strSql & "  nvl(LBUC_LREC5,'0') LBUC_LREC5,"
            strSql = strSql & "  nvl(LBUC_LREC6,'0') LBUC_LREC6,"
            strSql = strSql & "  nvl(LBUC_LREC7,'0') LBUC_LREC7,"
            strSql = strSql & "  nvl(LBUC_LREC8,'0') LBUC_LREC8,"
            strSql = strSql & "  nvl(LLINGBUC_RMOB1,'0')  LLINGBUC_RMOB1,"
            strSql = strSql & "  nvl(LLINGBUC_RMOB2,'0')  LLINGBUC_RMOB2,"
            strSql = strSql & "  nvl(LLINGBUC_RMOB3,'0')  LLINGBUC_RMOB3,"
            strSql = strSql & "  nvl(LLINGBUC_RMOB4,'0')  LLINGBUC_RMOB4,"
            strSql = strSql & "  nvl(LLINGBUC_RMOB5,'0')  LLINGBUC_RMOB5,"
            strSql = strSql & "  nvl(LLINGBUC_RMOB6,'0')  LLINGBUC_RMOB6,"
            strSql = strSql & "  nvl(LLINGBUC_RMOB7,'0')  LLINGBUC_RMOB7,"
            strSql = strSql & "  nvl(LLINGBUC_RMOB8,'0')  LLINGBUC_RMOB8,"
            strSql = strSql & "  nvl(LLINGBUC_LMOB1,'0')  LLINGBUC_LMOB1,"
            strSql = strSql & "  nvl(LLINGBUC_LMOB2,'0')  LLINGBUC_LMOB2,"
            strSql = strSql & "  nvl(LLINGBUC_LMOB3,'0')  LLINGBUC_LMOB3,"
            strSql = strSql & "  nvl(LLINGBUC_LMOB4,'0')  LLINGBUC_LMOB4,"
            strSql = strSql & "  nvl(LLINGBUC_LMOB5,'0')  LLINGBUC_LMOB5,"
            strSql = strSql & "  nvl(LLINGBUC_LMOB6,'0')  LLINGBUC_LMOB6,"
            strSql = strSql & "  nvl(LLINGBUC_LMOB7,'0')  LLINGBUC_LMOB7,"
            strSql = strSql & "  nvl(LLINGBUC_LMOB8,'0')  LLINGBUC_LMOB8,"

            ' These four columns have no nvl wrapper, so unlike the chart cells they can come back
            ' as DBNull.
            strSql = strSql & "  POC_MHCODE,PCC_TREATMENTPLAN, "
            strSql = strSql & "  PCC_COORDINATEID, PCC_PREVTREATMENTPLAN "
            strSql = strSql & "FROM " & sClinicalUser & "periodonticsconsult "
            ' OleDb placeholders are positional. The parameters below are matched to the ? marks
            ' by the order in which they are added, not by the names passed to AddWithValue, so
            ' that order must follow PT_NO, VSC_SLNO, DO_CODE, OPN_KEY.
            strSql = strSql & "WHERE PT_NO = ? "
            strSql = strSql & "AND VSC_SLNO=? "
            strSql = strSql & "AND DO_CODE =? "
            strSql = strSql & "AND OPN_KEY =?"
            sqlCmd.CommandText = strSql
            ' If(x, "") sends an empty string rather than Nothing when a caller passes Nothing
            ' explicitly.
            sqlCmd.Parameters.AddWithValue("PT_NO", If(PtNo, ""))
            sqlCmd.Parameters.AddWithValue("VSC_SLNO", If(VisitNo, ""))
            sqlCmd.Parameters.AddWithValue("DO_CODE", If(DoCode, ""))
            ' OpnKey is bound as a decimal. The default of 0 is compared literally against
            ' OPN_KEY.
            sqlCmd.Parameters.Add("OPN_KEY", OleDbType.Decimal).Value = OpnKey
            ' Load reads every row before the Using block closes the reader, which must happen
            ' before the connection closes.
            Using dr As OleDbDataReader = sqlCmd.ExecuteReader
                dtDentalExam.Load(dr)
            End Using
            sqlCon.Close()
            Return dtDentalExam
        Catch ex As Exception
            ' The log text includes HttpContext.Current.Request.RawUrl, so this handler requires a
            ' current web request.
            AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller gets Nothing, not an empty table, and must test for it.
            Return Nothing
        Finally
            ' Both objects are disposed whether or not the query succeeded.
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns dental order lines for a patient, visit and doctor, joined to procedure, dental
    ''' master and optional scheme pricing. It adds three computed columns: ApprovalStatus, InsSlno
    ''' and ExcludeCreditLimit. Pass _sqlCon and _oleDbTrans to run inside a caller's transaction;
    ''' otherwise the method opens and closes its own connection.
    ''' </summary>
    Public Function GetDentalOrder(ByVal PtNo As String, Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal SchemeCode As String = "",
                                   Optional ByVal Insured As Boolean = False, Optional ByVal _sqlCon As OracleConnection = Nothing, Optional _oleDbTrans As OracleTransaction = Nothing) As DataTable
        Dim appSettings As New AppSettings
        Dim oleDbCmd As New OracleCommand
        Dim dtDentalOrder As New DataTable
        Dim dtInsProcReq As New DataTable
        Dim dtPatProcReq As New DataTable
        ' blnCloseConn records ownership. It is True only when this method opened the connection,
        ' so a connection supplied by the caller is never closed or disposed here.
        Dim blnCloseConn As Boolean = False
        Dim strSql As String = ""
        Dim BillType As String = ""

        Try
            If IsNothing(_sqlCon) Then
                _sqlCon = New OracleConnection
                ' This uses GetConnectionStringForFunc, a different setting from the one
                ' GetDentalExam reads.
                _sqlCon.ConnectionString = appSettings.GetConnectionStringForFunc()
                _sqlCon.Open()
                blnCloseConn = True
            End If

            sClinicalUser = appSettings.GetClinicalUser()

            oleDbCmd.Connection = _sqlCon
            ' When a transaction is supplied, every query below runs inside it and can see its
            ' uncommitted changes.
            If Not IsNothing((_oleDbTrans)) Then
                oleDbCmd.Transaction = _oleDbTrans
            End If
            strSql = "SELECT DENTAL.PO_SLNO, "
            strSql = strSql & "  DENTAL.POD_DATE ""Date"", "
            strSql = strSql & "  DENTAL.POC_PDCODE PdCode, "
            strSql = strSql & "  DENTMAST.PDC_COORDINATE MSTCOORDS, "
            strSql = strSql & "  DENTAL.poc_toothno ToothNo, "
            ' DECODE maps a PD_SLNO of 0 to an empty literal and otherwise returns PD_SLNO itself.
            strSql = strSql & "  DECODE(DENTAL.PD_SLNO,0,'',DENTAL.PD_SLNO)ToothSlno, "
            strSql = strSql & "  DENTAL.poc_COORDS DETCOORDS, "
            strSql = strSql & "  DENTAL.poc_surface Surface, "
            strSql = strSql & "  DENTAL.PD_CODE ProcPdCode, PROC.ou_code lbCode, "
            strSql = strSql & "  PROC.PDC_DESC Description, "
            ' A null quantity counts as 1, both here and in the Amt expression.
            strSql = strSql & "  NVL(DENTAL.PON_QTY,1) Qty, "
            strSql = strSql & "  DENTAL.POC_REMARKS Remarks,"
            strSql = strSql & "      Scheme.sc_CODE SchemeCode, NVL(Scheme.SC_APPROVALREQ,'N') MasterApprReqd, "
            strSql = strSql & "      nvl(DENTAL.PDC_APPROVALREQUIRED,'N') ApprovalRequired, "
            ' Scheme is 'N' when no scheme row joined. Otherwise it is the literal chosen by
            ' Insured, which is baked into the SQL text rather than bound. For example,
            ' Insured=True with a matched scheme gives 'I', which the row loop later tests for.
            strSql = strSql & "      decode(Scheme.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme,nvl(Scheme.SC_STATUS,'N') as SchemeStatus, "
            ' A SchemeCode of Nothing makes .Length throw here, and the Catch turns that into a
            ' Nothing result. With a code, Rate is the scheme rate less its discount percent. For
            ' example, SCN_OPRATE 200 and SCN_DISCOUNTPER 10 give 200 - (10*200)/100 = 180. Lines
            ' with no scheme match fall back to PDN_RATE.
            If SchemeCode.Length > 0 Then
                strSql = strSql & "      decode(Scheme.sc_CODE,null, PROC.PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100)) Rate, "
            Else
                strSql = strSql & "  PROC.PDN_RATE Rate,"
            End If
            strSql = strSql & "  PROC.CPT_CODE CPT,"
            strSql = strSql & "  NVL(PROCDET.PAC_MARK,'N') Billed,"
            strSql = strSql & "  PROCDET.PR_SLNO,"
            ' Amt repeats the Rate expression times the quantity. Both branches must stay in step
            ' with the Rate branches above. For example, a quantity of 2 at a scheme rate of 180
            ' gives 360.
            If SchemeCode.Length > 0 Then
                strSql = strSql & "(NVL(DENTAL.PON_QTY,1)* ( decode(Scheme.sc_CODE,null, PROC.PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100)))) Amt,  "
            Else
                strSql = strSql & "  (NVL(DENTAL.PON_QTY,1)* (PROC.PDN_RATE)) Amt,"
            End If
            strSql = strSql & "  DENTAL.INC_SLNO,"
            strSql = strSql & "  DENTAL.PDC_MHCODE,NVL(poc_appreqrequest,'N') poc_appreqrequest"
            ' The joins use Oracle (+) syntax. PROC and DENTMAST are inner joins, while PROCDET,
            ' DENTDETL and the scheme table are optional, so order lines missing from those still
            ' appear.
            strSql = strSql & " FROM PATDENTALORDERDETL DENTAL, "
            strSql = strSql & "  VW_PRODESCRIPTION PROC, "
            strSql = strSql & "  PRODENTALMAST DENTMAST, "
            strSql = strSql & "  PRODENTALDETL DENTDETL, "
            strSql = strSql & "  PATPROCDREQDET PROCDET"
            strSql = strSql & "   , schemeop scheme  "
            strSql = strSql & " WHERE DENTAL.PD_CODE =PROC.PD_CODE"
            strSql = strSql & " And DENTAL.PDC_MHCODE = PROC.MH_CODE"
            ' The (+) marks the optional side. Moving it would drop order lines that have no
            ' matching row on that side.
            strSql = strSql & " AND PROCDET.PR_SLNO(+)=DENTAL.PR_SLNO "
            strSql = strSql & " AND DENTAL.PD_CODE=PROCDET.PD_CODE(+)"
            strSql = strSql & " AND DENTAL.POC_PDCODE=DENTMAST.PD_CODE "
            strSql = strSql & " AND DENTAL.PD_SLNO   =DENTDETL.PD_SLNO(+) "
            ' These are named Oracle bind variables, supplied by parameter name below.
            strSql = strSql & " AND PT_NO            =:PtNo "
            strSql = strSql & " AND VSC_SLNO         =:VisitNo "
            strSql = strSql & " AND DO_CODE          =:DoCode"
            ' Every scheme condition carries (+). That keeps the scheme table outer-joined even
            ' though it is filtered by code and HoCode; without it, unmatched order lines would
            ' disappear.
            strSql = strSql & "     AND PROC.pd_code=Scheme.pd_code(+)  "
            strSql = strSql & "     AND Scheme.sc_CODE(+)=:SchemeCode "
            ' HoCode is read from the session. When the session has no value, DBNull is bound;
            ' equality with NULL is never true, so no scheme row matches and every line falls back
            ' to the unschemed values.
            strSql = strSql & "  AND scheme.SCC_MHCODE(+) = :HoCode "

            strSql = strSql & " ORDER BY  DENTAL.PO_SLNO "

            oleDbCmd.CommandText = strSql
            ' The same command object is reused for every query in this method, so its parameters
            ' are cleared before each new statement.
            oleDbCmd.Parameters.Clear()
            oleDbCmd.Parameters.AddWithValue("PtNo", If(PtNo, ""))
            oleDbCmd.Parameters.AddWithValue("VisitNo", If(VisitNo, ""))
            oleDbCmd.Parameters.AddWithValue("DoCode", If(DoCode, ""))
            oleDbCmd.Parameters.AddWithValue("SchemeCode", If(SchemeCode, ""))
            ' This requires HttpContext.Current and its Session to be available.
            oleDbCmd.Parameters.AddWithValue("HoCode", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            Using dr As OracleDataReader = oleDbCmd.ExecuteReader
                dtDentalOrder.Load(dr)
            End Using
            ' The three added columns are untyped and therefore hold strings. Billed comes from an
            ' expression column and may be loaded read-only, so it is unlocked because the loop
            ' overwrites it.
            dtDentalOrder.Columns.Add("ApprovalStatus")
            dtDentalOrder.Columns.Add("InsSlno")
            dtDentalOrder.Columns.Add("ExcludeCreditLimit")
            dtDentalOrder.Columns("Billed").ReadOnly = False
            ' Each order line triggers two to four more queries on the same command and
            ' transaction: the insurance request, optionally the linked procedure request, the
            ' visit, and for insured lines the copay category.
            For Each drResult As DataRow In dtDentalOrder.Rows
                ' This looks up the insurance request that matches the line's procedure and
                ' INC_SLNO. Only the first returned row is used below.
                strSql = "select INSPROCREQDETL.INC_SLNO,INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,nvl(INC_CLOSE,'N') CLOSE from INSPROCREQMST,INSPROCREQDETL "
                strSql = strSql & " WHERE INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO AND PD_CODE=:ProcPdCode AND INSPROCREQMST.INC_SLNO=:IncSlno"
                oleDbCmd.CommandText = strSql
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("ProcPdCode", drResult("ProcPdCode"))
                oleDbCmd.Parameters.AddWithValue("IncSlno", drResult("INC_SLNO"))
                Using dr1 As OracleDataReader = oleDbCmd.ExecuteReader
                    dtInsProcReq.Load(dr1)
                End Using
                ' ApprovalStatus rules: a line with no request row gets 'N'. When INS_MARK is 'Y'
                ' or 'R', it is used as is. Otherwise a CLOSE of 'S' wins, and if CLOSE is not
                ' 'S', INS_MARK (defaulting to 'N') is used. For example, INS_MARK 'N' with CLOSE
                ' 'S' gives 'S', while INS_MARK 'R' with CLOSE 'S' gives 'R'.
                If dtInsProcReq.Rows.Count > 0 Then
                    If dtInsProcReq.Rows(0)("INS_MARK").ToString() <> "Y" And dtInsProcReq.Rows(0)("INS_MARK").ToString() <> "R" Then
                        If dtInsProcReq.Rows(0)("CLOSE").ToString() = "S" Then
                            drResult("ApprovalStatus") = dtInsProcReq.Rows(0)("CLOSE").ToString()
                        Else
                            drResult("ApprovalStatus") = dtInsProcReq.Rows(0)("INS_MARK").ToString()

                        End If
                    Else
                        drResult("ApprovalStatus") = dtInsProcReq.Rows(0)("INS_MARK").ToString()
                    End If
                    ' When the request points to a procedure request, Billed is replaced with that
                    ' request's PAC_MARK. This reads Rows(0) directly, so if no matching row
                    ' exists it throws and the whole call returns Nothing.
                    If Not IsDBNull(dtInsProcReq.Rows(0)("PR_SLNO")) Then
                        strSql = "select PR_SLNO,nvl(PATPROCDREQDET.PAC_MARK,'N') PAC_MARK from PATPROCDREQDET "
                        strSql = strSql & " WHERE PD_CODE=:ProcPdCode AND PR_SLNO=:PrSlno"
                        oleDbCmd.CommandText = strSql
                        oleDbCmd.Parameters.Clear()
                        oleDbCmd.Parameters.AddWithValue("ProcPdCode", drResult("ProcPdCode"))
                        oleDbCmd.Parameters.AddWithValue("PrSlno", dtInsProcReq.Rows(0)("PR_SLNO"))
                        Using dr2 As OracleDataReader = oleDbCmd.ExecuteReader
                            dtPatProcReq.Load(dr2)
                        End Using
                        drResult("Billed") = dtPatProcReq.Rows(0)("PAC_MARK")
                    End If

                Else
                    drResult("ApprovalStatus") = "N"
                End If
                ' The insurance serial for the visit is fetched for each line with the same three
                ' keys, so every row receives the same InsSlno.
                strSql = " Select INS_SLNO from visitmast, visitdetl where  "
                strSql = strSql & "visitmast.VSC_SLNO=visitdetl.VSC_SLNO and "
                strSql = strSql & "visitmast.VSC_SLNO=:VisitNo and "
                strSql = strSql & "visitdetl.PT_NO=:PtNo and "
                strSql = strSql & "visitdetl.DO_CODE=:DoCode"
                oleDbCmd.CommandText = strSql
                oleDbCmd.Parameters.Clear()
                oleDbCmd.Parameters.AddWithValue("VisitNo", If(VisitNo, ""))
                oleDbCmd.Parameters.AddWithValue("PtNo", If(PtNo, ""))
                oleDbCmd.Parameters.AddWithValue("DoCode", If(DoCode, ""))
                Using dr3 As OracleDataReader = oleDbCmd.ExecuteReader
                    ' If several rows come back, the last one wins. A null INS_SLNO becomes "". If
                    ' no row comes back, InsSlno stays DBNull, whose ToString() is also "".
                    While dr3.Read()
                        If Not dr3.IsDBNull(0) Then
                            drResult("InsSlno") = dr3.GetValue(0)
                        Else
                            drResult("InsSlno") = ""
                        End If
                    End While
                End Using
                ' The copay lookup runs only for lines priced under a scheme with Insured=True and
                ' a visit that has an insurance serial. ExcludeCreditLimit is preset to 'N' and
                ' overwritten by the last copay row found; other lines leave it DBNull.
                If drResult("Scheme") = "I" And drResult("InsSlno").ToString() <> "" Then
                    drResult("ExcludeCreditLimit") = "N"
                    strSql = "Select Nvl(INC_EXCLUDELIMIT,'N') INC_EXCLUDELIMIT "
                    strSql = strSql & "From Ins_Categwisecopay "
                    strSql = strSql & " Where Ins_Slno = :InsSlno "
                    ' The nested subqueries go from the procedure to its group and then to its
                    ' category, and match that category against the copay rows for the insurance
                    ' serial.
                    strSql = strSql & " And Pc_Code In (Select Pc_Code From Progroup Where Pg_Code In (Select Pg_Code From Prodescription Where Pd_Code = :ProcPdCode))"
                    oleDbCmd.CommandText = strSql
                    oleDbCmd.Parameters.Clear()
                    oleDbCmd.Parameters.AddWithValue("InsSlno", drResult("InsSlno"))
                    oleDbCmd.Parameters.AddWithValue("ProcPdCode", drResult("ProcPdCode"))
                    Using dr1 As OracleDataReader = oleDbCmd.ExecuteReader
                        While dr1.Read()
                            drResult("ExcludeCreditLimit") = dr1.GetValue(0)
                        End While
                    End Using
                End If
                ' Reset clears both rows and columns. Without it, the next Load would append to
                ' this line's results and Rows(0) would keep pointing at the first line's data.
                dtPatProcReq.Reset()
                dtInsProcReq.Reset()
            Next
            ' Only a connection this method opened is closed; a caller's connection stays open for
            ' its transaction.
            If blnCloseConn Then
                _sqlCon.Close()
            End If
            Return dtDentalOrder
        Catch ex As Exception
            ' On any failure, including inside the row loop, the caller gets Nothing. A supplied
            ' transaction is left for the caller to commit or roll back.
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The command is always disposed, but the connection only when this method created it.
            oleDbCmd.Dispose()
            If blnCloseConn Then
                _sqlCon.Dispose()
            End If

        End Try
    End Function


End Class
