' Both functions read rows from the periodonticsconsult table for one PT_NO, VSC_SLNO, DO_CODE and
' OPN_KEY and return them as a DataTable. They use the same filter and differ only in the columns
' they select. The first returns flag and free-text columns; the second returns a large numbered
' grid plus a treatment plan column. Each call opens and disposes its own OleDb connection, built
' from the AppSettings connection string. Each also reassigns the class member sClinicalUser,
' which prefixes the table name. Neither function depends on the other or on call order, and both
' log any failure and return Nothing instead of throwing.
Imports System.Data.OleDb
Imports System.Web
Partial Public Class DentalOrderingDAL

    ''' <summary>
    ''' Returns the LYM_, IO_, PS_ and P_ columns for matching rows. The result is an empty table
    ''' when nothing matches and Nothing when any step fails, so callers must check for Nothing
    ''' before reading Rows. With only PtNo supplied, the query still compares VSC_SLNO and DO_CODE
    ''' to empty strings and OPN_KEY to 0; omitted arguments do not widen the match.
    ''' </summary>
    Public Function GetDentalExamEntry(ByVal PtNo As String, Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal OpnKey As Int64 = 0) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Try
            ' The connection must be open before the reader runs. Opening it first also means a
            ' bad connection string fails here and goes to the Catch block.
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            ' sClinicalUser is a class-level member, not a local, so every call overwrites it for
            ' the whole instance. Its value is pasted directly in front of the table name in the
            ' FROM clause.
            sClinicalUser = objAppSettings.GetClinicalUser()
            oCmd.Connection = oConn

            sSQL = "SELECT GI_SLNO, "
            sSQL = sSQL & "  OPN_KEY, "
            sSQL = sSQL & "  PT_NO, "
            sSQL = sSQL & "  VSC_SLNO, "
            sSQL = sSQL & "  DO_CODE, "
            sSQL = sSQL & "  VSD_DATE, "
            sSQL = sSQL & "  US_CODE, "
            sSQL = sSQL & "  ENT_DATE, "
            sSQL = sSQL & "  EDIT_DATE, "
            ' nvl turns a NULL flag into 'N'. Callers can then compare these three columns to a
            ' letter without first checking for DBNull.
            sSQL = sSQL & "    nvl(LYM_SYMM,'N') LYM_SYMM, "
            sSQL = sSQL & "    nvl(LYM_SWEL,'N') LYM_SWEL, "
            sSQL = sSQL & "    nvl(LYM_PAIN,'N') LYM_PAIN, "
            ' Unlike the flag columns, the columns from here through PS_ARCHI are not wrapped in
            ' nvl. They can arrive as DBNull in the DataTable.
            sSQL = sSQL & "    LYM_OTH , "
            sSQL = sSQL & "    IO_LIPS , "
            sSQL = sSQL & "    IO_CHEEKS, "
            sSQL = sSQL & "    IO_TONQUE, "
            sSQL = sSQL & "    IO_PHARYNX, "
            sSQL = sSQL & "    IO_FOM , "
            sSQL = sSQL & "    IO_OTHERS , "
            sSQL = sSQL & "    GST_ENTRY , "
            sSQL = sSQL & "    PS_COLOR , "
            sSQL = sSQL & "    PS_MARGINS , "
            sSQL = sSQL & "    PS_PAPILLAE , "
            sSQL = sSQL & "    PS_CONSISTANCY , "
            sSQL = sSQL & "    PS_ARCHI, "
            ' The three P_ flags get the same NULL-to-'N' default as the LYM_ flags. The remaining
            ' four columns on this line come back raw.
            sSQL = sSQL & "    NVL(P_BLEEDING,'N') P_BLEEDING, "
            sSQL = sSQL & "    NVL(P_SUPRESSION,'N') P_SUPRESSION, "
            sSQL = sSQL & "    NVL(P_POCKETING,'N') P_POCKETING, POC_MHCODE,PCC_EXAMMINATION, RH_CODE, PCC_PREVEXAMINREMARKS "
            ' A missing or different prefix changes which schema's table is queried. The string is
            ' concatenated, so it must already carry any separator the name needs.
            sSQL = sSQL & "FROM " & sClinicalUser & "periodonticsconsult "
            ' OleDb binds "?" markers by position, not by name. The three AddWithValue calls below
            ' must therefore stay in the same order as these markers: patient, visit, doctor code.
            sSQL = sSQL & "WHERE PT_NO = ? "
            sSQL = sSQL & "AND VSC_SLNO= ? "
            sSQL = sSQL & "AND DO_CODE = ? "
            ' OpnKey is written into the SQL text as a number rather than bound as a parameter.
            ' For example, OpnKey = 42 yields "AND OPN_KEY =42", and the default gives "AND
            ' OPN_KEY =0".
            sSQL = sSQL & "AND OPN_KEY =" & OpnKey & ""
            oCmd.CommandText = sSQL
            ' If(x, "") replaces Nothing with an empty string, so a null argument never reaches
            ' the provider as a null value. The "@" names are labels only; OleDb ignores them when
            ' matching.
            oCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            oCmd.Parameters.AddWithValue("@VisitNo", If(VisitNo, ""))
            oCmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            ' Load copies every row and column into dt. The Using block then closes the reader
            ' before the connection is closed on the next line.
            Using dr As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            ' Closing here is not strictly required, because Finally disposes the connection. It
            ' does release the connection before the table is handed back.
            oConn.Close()
            Return dt
        Catch ex As Exception
            ' The log entry includes the declaring type, the method name, the exception message
            ' and the raw URL of the current web request. The method therefore assumes it runs
            ' inside an ASP.NET request.
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Swallowing the exception means callers see only Nothing. The cause is recorded only
            ' in the text log.
            Return Nothing
        Finally
            ' Finally runs after both the Return in Try and the Return in Catch, so command and
            ' connection are disposed on every path.
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Takes the same arguments and applies the same WHERE clause as GetDentalExamEntry. It returns
    ''' a different column set from the same rows. Calling both with identical arguments gives the
    ''' two halves of one record. The empty, Nothing and failure behaviour is the same as in that
    ''' function.
    ''' </summary>
    Public Function GetExamEntryDentalExam(ByVal PtNo As String, Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal OpnKey As Int64 = 0) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser()
            oCmd.Connection = oConn

            sSQL = "SELECT GI_SLNO, "
            sSQL = sSQL & "  OPN_KEY, "
            sSQL = sSQL & "  PT_NO, "
            sSQL = sSQL & "  VSC_SLNO, "
            sSQL = sSQL & "  DO_CODE, "
            sSQL = sSQL & "  VSD_DATE, "
            sSQL = sSQL & "  US_CODE, "
            sSQL = sSQL & "  ENT_DATE, "
            sSQL = sSQL & "  EDIT_DATE, "
            ' Every grid column below is wrapped in nvl with the string '0' and aliased back to
            ' its own name. The DataTable columns therefore keep the table's names, and an
            ' unrecorded cell reads as "0" rather than DBNull.
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RPOC1,'0') PCN_UBUCEXAM_RPOC1, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RPOC2,'0') PCN_UBUCEXAM_RPOC2, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RPOC3,'0') PCN_UBUCEXAM_RPOC3, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RPOC4,'0') PCN_UBUCEXAM_RPOC4, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RPOC5,'0') PCN_UBUCEXAM_RPOC5, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RPOC6,'0') PCN_UBUCEXAM_RPOC6, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RPOC7,'0') PCN_UBUCEXAM_RPOC7, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RPOC8,'0') PCN_UBUCEXAM_RPOC8, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LPOC1,'0') PCN_UBUCEXAM_LPOC1, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LPOC2,'0') PCN_UBUCEXAM_LPOC2, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LPOC3,'0') PCN_UBUCEXAM_LPOC3, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LPOC4,'0') PCN_UBUCEXAM_LPOC4, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LPOC5,'0') PCN_UBUCEXAM_LPOC5, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LPOC6,'0') PCN_UBUCEXAM_LPOC6, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LPOC7,'0') PCN_UBUCEXAM_LPOC7, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LPOC8,'0') PCN_UBUCEXAM_LPOC8, "
            ' The grid follows a fixed pattern. Each group has an R set and an L set numbered 1 to
            ' 8, giving 32 columns for the four-part groups. Adding a position means adding both
            ' the R and the L line for each affected group.
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RREC1,'0') PCN_UBUCEXAM_RREC1, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RREC2,'0') PCN_UBUCEXAM_RREC2, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RREC3,'0') PCN_UBUCEXAM_RREC3, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RREC4,'0') PCN_UBUCEXAM_RREC4, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RREC5,'0') PCN_UBUCEXAM_RREC5, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RREC6,'0') PCN_UBUCEXAM_RREC6, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RREC7,'0') PCN_UBUCEXAM_RREC7, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_RREC8,'0') PCN_UBUCEXAM_RREC8, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LREC1,'0') PCN_UBUCEXAM_LREC1, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LREC2,'0') PCN_UBUCEXAM_LREC2, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LREC3,'0') PCN_UBUCEXAM_LREC3, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LREC4,'0') PCN_UBUCEXAM_LREC4, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LREC5,'0') PCN_UBUCEXAM_LREC5, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LREC6,'0') PCN_UBUCEXAM_LREC6, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LREC7,'0') PCN_UBUCEXAM_LREC7, "
            sSQL = sSQL & "  nvl(PCN_UBUCEXAM_LREC8,'0') PCN_UBUCEXAM_LREC8, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RPOC1,'0') PCN_UPALEXAM_RPOC1, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RPOC2,'0') PCN_UPALEXAM_RPOC2, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RPOC3,'0') PCN_UPALEXAM_RPOC3, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RPOC4,'0') PCN_UPALEXAM_RPOC4, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RPOC5,'0') PCN_UPALEXAM_RPOC5, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RPOC6,'0') PCN_UPALEXAM_RPOC6, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RPOC7,'0') PCN_UPALEXAM_RPOC7, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RPOC8,'0') PCN_UPALEXAM_RPOC8, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LPOC1,'0') PCN_UPALEXAM_LPOC1, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LPOC2,'0') PCN_UPALEXAM_LPOC2, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LPOC3,'0') PCN_UPALEXAM_LPOC3, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LPOC4,'0') PCN_UPALEXAM_LPOC4, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LPOC5,'0') PCN_UPALEXAM_LPOC5, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LPOC6,'0') PCN_UPALEXAM_LPOC6, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LPOC7,'0') PCN_UPALEXAM_LPOC7, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LPOC8,'0') PCN_UPALEXAM_LPOC8, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RREC1,'0') PCN_UPALEXAM_RREC1, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RREC2,'0') PCN_UPALEXAM_RREC2, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RREC3,'0') PCN_UPALEXAM_RREC3, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RREC4,'0') PCN_UPALEXAM_RREC4, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RREC5,'0') PCN_UPALEXAM_RREC5, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RREC6,'0') PCN_UPALEXAM_RREC6, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RREC7,'0') PCN_UPALEXAM_RREC7, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_RREC8,'0') PCN_UPALEXAM_RREC8, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LREC1,'0') PCN_UPALEXAM_LREC1, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LREC2,'0') PCN_UPALEXAM_LREC2, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LREC3,'0') PCN_UPALEXAM_LREC3, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LREC4,'0') PCN_UPALEXAM_LREC4, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LREC5,'0') PCN_UPALEXAM_LREC5, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LREC6,'0') PCN_UPALEXAM_LREC6, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LREC7,'0') PCN_UPALEXAM_LREC7, "
            sSQL = sSQL & "  nvl(PCN_UPALEXAM_LREC8,'0') PCN_UPALEXAM_LREC8, "
            ' The UBUCPALEXAM group has only RMOB and LMOB sets, which gives 16 columns instead of
            ' 32.
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_RMOB1,'0') PCN_UBUCPALEXAM_RMOB1, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_RMOB2,'0') PCN_UBUCPALEXAM_RMOB2, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_RMOB3,'0') PCN_UBUCPALEXAM_RMOB3, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_RMOB4,'0') PCN_UBUCPALEXAM_RMOB4, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_RMOB5,'0') PCN_UBUCPALEXAM_RMOB5, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_RMOB6,'0') PCN_UBUCPALEXAM_RMOB6, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_RMOB7,'0') PCN_UBUCPALEXAM_RMOB7, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_RMOB8,'0') PCN_UBUCPALEXAM_RMOB8, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_LMOB1,'0') PCN_UBUCPALEXAM_LMOB1, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_LMOB2,'0') PCN_UBUCPALEXAM_LMOB2, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_LMOB3,'0') PCN_UBUCPALEXAM_LMOB3, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_LMOB4,'0') PCN_UBUCPALEXAM_LMOB4, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_LMOB5,'0') PCN_UBUCPALEXAM_LMOB5, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_LMOB6,'0') PCN_UBUCPALEXAM_LMOB6, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_LMOB7,'0') PCN_UBUCPALEXAM_LMOB7, "
            sSQL = sSQL & "  nvl(PCN_UBUCPALEXAM_LMOB8,'0') PCN_UBUCPALEXAM_LMOB8, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RPOC1,'0') PCN_LLINGEXAM_RPOC1, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RPOC2,'0') PCN_LLINGEXAM_RPOC2, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RPOC3,'0') PCN_LLINGEXAM_RPOC3, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RPOC4,'0') PCN_LLINGEXAM_RPOC4, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RPOC5,'0') PCN_LLINGEXAM_RPOC5, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RPOC6,'0') PCN_LLINGEXAM_RPOC6, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RPOC7,'0') PCN_LLINGEXAM_RPOC7, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RPOC8,'0') PCN_LLINGEXAM_RPOC8, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LPOC1,'0') PCN_LLINGEXAM_LPOC1, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LPOC2,'0') PCN_LLINGEXAM_LPOC2, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LPOC3,'0') PCN_LLINGEXAM_LPOC3, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LPOC4,'0') PCN_LLINGEXAM_LPOC4, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LPOC5,'0') PCN_LLINGEXAM_LPOC5, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LPOC6,'0') PCN_LLINGEXAM_LPOC6, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LPOC7,'0') PCN_LLINGEXAM_LPOC7, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LPOC8,'0') PCN_LLINGEXAM_LPOC8, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RREC1,'0') PCN_LLINGEXAM_RREC1, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RREC2,'0') PCN_LLINGEXAM_RREC2, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RREC3,'0') PCN_LLINGEXAM_RREC3, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RREC4,'0') PCN_LLINGEXAM_RREC4, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RREC5,'0') PCN_LLINGEXAM_RREC5, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RREC6,'0') PCN_LLINGEXAM_RREC6, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RREC7,'0') PCN_LLINGEXAM_RREC7, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_RREC8,'0') PCN_LLINGEXAM_RREC8, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LREC1,'0') PCN_LLINGEXAM_LREC1, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LREC2,'0') PCN_LLINGEXAM_LREC2, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LREC3,'0') PCN_LLINGEXAM_LREC3, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LREC4,'0') PCN_LLINGEXAM_LREC4, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LREC5,'0') PCN_LLINGEXAM_LREC5, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LREC6,'0') PCN_LLINGEXAM_LREC6, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LREC7,'0') PCN_LLINGEXAM_LREC7, "
            sSQL = sSQL & "  nvl(PCN_LLINGEXAM_LREC8,'0') PCN_LLINGEXAM_LREC8, "
            ' These lines end with a comma and no trailing space. The next fragment starts with
            ' spaces, so the concatenated SQL still separates the items.
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RPOC1,'0') PCN_LBUCEXAM_RPOC1,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RPOC2,'0') PCN_LBUCEXAM_RPOC2,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RPOC3,'0') PCN_LBUCEXAM_RPOC3,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RPOC4,'0') PCN_LBUCEXAM_RPOC4,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RPOC5,'0') PCN_LBUCEXAM_RPOC5,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RPOC6,'0') PCN_LBUCEXAM_RPOC6,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RPOC7,'0') PCN_LBUCEXAM_RPOC7,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RPOC8,'0') PCN_LBUCEXAM_RPOC8,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LPOC1,'0') PCN_LBUCEXAM_LPOC1,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LPOC2,'0') PCN_LBUCEXAM_LPOC2,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LPOC3,'0') PCN_LBUCEXAM_LPOC3,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LPOC4,'0') PCN_LBUCEXAM_LPOC4,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LPOC5,'0') PCN_LBUCEXAM_LPOC5,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LPOC6,'0') PCN_LBUCEXAM_LPOC6,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LPOC7,'0') PCN_LBUCEXAM_LPOC7,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LPOC8,'0') PCN_LBUCEXAM_LPOC8,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RREC1,'0') PCN_LBUCEXAM_RREC1,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RREC2,'0') PCN_LBUCEXAM_RREC2,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RREC3,'0') PCN_LBUCEXAM_RREC3,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RREC4,'0') PCN_LBUCEXAM_RREC4,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RREC5,'0') PCN_LBUCEXAM_RREC5,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RREC6,'0') PCN_LBUCEXAM_RREC6,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RREC7,'0') PCN_LBUCEXAM_RREC7,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_RREC8,'0') PCN_LBUCEXAM_RREC8,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LREC1,'0') PCN_LBUCEXAM_LREC1,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LREC2,'0') PCN_LBUCEXAM_LREC2,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LREC3,'0') PCN_LBUCEXAM_LREC3,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LREC4,'0') PCN_LBUCEXAM_LREC4,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LREC5,'0') PCN_LBUCEXAM_LREC5,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LREC6,'0') PCN_LBUCEXAM_LREC6,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LREC7,'0') PCN_LBUCEXAM_LREC7,"
            sSQL = sSQL & "  nvl(PCN_LBUCEXAM_LREC8,'0') PCN_LBUCEXAM_LREC8,"
            ' LLINGBUCEXAM mirrors UBUCPALEXAM, with 16 RMOB and LMOB columns. Together with the
            ' four 32-column groups, the query returns 160 defaulted grid columns.
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_RMOB1,'0')  PCN_LLINGBUCEXAM_RMOB1,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_RMOB2,'0')  PCN_LLINGBUCEXAM_RMOB2,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_RMOB3,'0')  PCN_LLINGBUCEXAM_RMOB3,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_RMOB4,'0')  PCN_LLINGBUCEXAM_RMOB4,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_RMOB5,'0')  PCN_LLINGBUCEXAM_RMOB5,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_RMOB6,'0')  PCN_LLINGBUCEXAM_RMOB6,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_RMOB7,'0')  PCN_LLINGBUCEXAM_RMOB7,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_RMOB8,'0')  PCN_LLINGBUCEXAM_RMOB8,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_LMOB1,'0')  PCN_LLINGBUCEXAM_LMOB1,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_LMOB2,'0')  PCN_LLINGBUCEXAM_LMOB2,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_LMOB3,'0')  PCN_LLINGBUCEXAM_LMOB3,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_LMOB4,'0')  PCN_LLINGBUCEXAM_LMOB4,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_LMOB5,'0')  PCN_LLINGBUCEXAM_LMOB5,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_LMOB6,'0')  PCN_LLINGBUCEXAM_LMOB6,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_LMOB7,'0')  PCN_LLINGBUCEXAM_LMOB7,"
            sSQL = sSQL & "  nvl(PCN_LLINGBUCEXAM_LMOB8,'0')  PCN_LLINGBUCEXAM_LMOB8,"
            ' The last grid line above must end with a comma, because these two columns follow it.
            ' They are not wrapped in nvl, so either can be DBNull.
            sSQL = sSQL & "  POC_MHCODE,PCC_TREATMENTPLAN "
            ' This is the same table and schema prefix as the first function. A change to the
            ' prefix or the table name has to be made in both queries to keep them reading the
            ' same rows.
            sSQL = sSQL & "FROM " & sClinicalUser & "periodonticsconsult "
            sSQL = sSQL & "WHERE PT_NO = ? "
            sSQL = sSQL & "AND VSC_SLNO= ? "
            sSQL = sSQL & "AND DO_CODE = ? "
            ' This must match the filter in GetDentalExamEntry exactly. Otherwise the two
            ' functions could return different rows for the same arguments.
            sSQL = sSQL & "AND OPN_KEY =" & OpnKey & ""
            oCmd.CommandText = sSQL
            ' The positional order is again patient, visit, doctor code, matching the three "?"
            ' markers in the WHERE clause.
            oCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            oCmd.Parameters.AddWithValue("@VisitNo", If(VisitNo, ""))
            oCmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            Using dr As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the first function, a failure yields Nothing, while no matching rows yields an
            ' empty DataTable that still has all the selected columns.
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

End Class
