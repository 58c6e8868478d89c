' Reads the query-and-reply history for one insurance record from an Oracle database over OleDb
' and returns it as a DataTable. A single method builds one SQL statement that merges asked
' queries, replies and externally submitted files into one ordered list. It binds positional
' parameters in the order their placeholders appear, then loads the rows. Failures are logged and
' return Nothing.
Imports System
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Null Slno or Type are bound as empty strings. Query_flg "E" keeps only external entries, "I"
    ''' keeps entries whose query type is null or 'I', and any other value adds no filter.
    ''' </summary>
    Public Function GetQueryData(ByVal Slno As String, ByVal Type As String, Optional ByVal Query_flg As String = "") As DataTable
        Dim clsAppSett As New AppSettings()
        Dim objCon As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dtQuery As New DataTable
        Dim strSql As String = ""

        Try
            objCon.ConnectionString = clsAppSett.GetConnectionString()
            objCon.Open()
            ' Sets the class-level sClinicalUser field on every call, although this query does not
            ' read it.
            sClinicalUser = clsAppSett.GetClinicalUser


            objCmd.Connection = objCon

            ' The outer select reads the merged rows and defaults a null user type, ask-to or
            ' query type to 'I'.
            strSql = "SELECT TYPE TYPE, "
            strSql += "  IQC_TYPE, "
            strSql += "  IQC_SLNO, "
            strSql += "  QUERY, "
            strSql += "  TO_CHAR(QDATE,'dd/MM/yyyy') QDATE, "
            strSql += "  QDATE QDATETIME, "
            strSql += "  INITCAP(USC_NAME) USC_NAME, "
            strSql += "  IQN_SEQUENCE SEQUENCE, "
            strSql += "  IQC_TYPE, "
            strSql += "  IQC_SLNO, "
            strSql += "  MH_CODE, "
            strSql += "  NVL(IQC_USERTYPE,'I') IQC_USERTYPE, "
            strSql += "  NVL(IQC_QUERYASKTO,'I') IQC_QUERYASKTO, "
            strSql += "  NVL(IQC_QUERYTYPE,'I') IQC_QUERYTYPE, "
            strSql += "  FILEPATH "
            strSql += "FROM "
            ' First branch: one 'ASK' row per query with asked text. The (+) outer join to USERS
            ' keeps the row with a null name when no user matches.
            strSql += "  (SELECT 'ASK' TYPE, "
            strSql += "    IQC_QUERYASK QUERY, "
            strSql += "    IQD_ASKEDDATE QDATE, "
            strSql += "    IQC_US_CODE, "
            strSql += "    IQC_USERTYPE, "
            strSql += "    IQC_QUERYTYPE, "
            strSql += "    IQC_QUERYASKTO, "
            strSql += "    IQN_SEQUENCE, "
            strSql += "    USC_NAME, "
            strSql += "    INS_QUERY.IQC_TYPE , "
            strSql += "    INS_QUERY.IQC_SLNO, "
            strSql += "    INS_QUERY.MH_CODE, "
            ' The correlated subquery joins every matching file path for the same serial and query
            ' sequence into one string. XMLAGG adds a comma after each path and RTRIM removes the
            ' last, so paths a and b become "a,b".
            strSql += "    (SELECT "
            strSql += " RTRIM(XMLAGG(XMLELEMENT(e,IDC_FILEPATH || ',')).EXTRACT('//text()'),',') IDC_FILEPATH"
            strSql += "    FROM INS_FILEDETL "
            strSql += "    WHERE INS_FILEDETL.IQC_SLNO=INS_QUERY.IQC_SLNO "
            strSql += "    AND INS_FILEDETL.IDC_TYPE     = ? "
            ' OleDb binds "?" by position. Each AddWithValue is placed right after its placeholder
            ' so that all six values (Type four times, then Slno, then the head-office code) line
            ' up in text order.
            objCmd.Parameters.AddWithValue("?", If(Type, ""))
            strSql += "    AND INS_FILEDETL.IDC_STATUS IN('Q','I')"
            strSql += "    AND ins_query.iqn_sequence    =INS_FILEDETL.IDN_QUERYSEQUENCE "
            strSql += "    )FILEPATH "
            strSql += "  FROM INS_QUERY, "
            strSql += "    USERS "
            strSql += "  WHERE INS_QUERY.IQC_US_CODE=USERS.US_CODE(+) "
            strSql += "  AND IQC_QUERYASK          IS NOT NULL "
            strSql += "  UNION ALL "
            ' Reply branch: uses the replier code for the user name. UNION ALL takes column names
            ' from the first branch, so IQC_RUSCODE appears as IQC_US_CODE.
            strSql += "  SELECT 'REP' TYPE, "
            strSql += "    IQC_QUERYREPLID QUERY, "
            strSql += "    IQD_REPLIEDDATE QDATE, "
            strSql += "    IQC_RUSCODE, "
            strSql += "    IQC_USERTYPE, "
            strSql += "    IQC_QUERYTYPE, "
            strSql += "    IQC_QUERYASKTO, "
            strSql += "    IQN_SEQUENCE, "
            strSql += "    USC_NAME, "
            strSql += "    INS_QUERY.IQC_TYPE , "
            strSql += "    INS_QUERY.IQC_SLNO, "
            strSql += "    INS_QUERY.MH_CODE, "
            strSql += "    (SELECT "
            strSql += " RTRIM(XMLAGG(XMLELEMENT(e,IDC_FILEPATH || ',')).EXTRACT('//text()'),',') IDC_FILEPATH"
            strSql += "    FROM INS_FILEDETL "
            strSql += "    WHERE INS_FILEDETL.IQC_SLNO=INS_QUERY.IQC_SLNO "
            strSql += "    AND INS_FILEDETL.IDC_TYPE     = ? "
            objCmd.Parameters.AddWithValue("?", If(Type, ""))
            ' Attachments on reply rows use statuses D and E, while asked rows use Q and I.
            strSql += "    AND INS_FILEDETL.IDC_STATUS IN('D','E')"
            strSql += "    AND ins_query.iqn_sequence    =INS_FILEDETL.IDN_QUERYSEQUENCE "
            strSql += "    ) FILEPATH "
            strSql += "  FROM INS_QUERY, "
            strSql += "    USERS "
            strSql += "  WHERE INS_QUERY.IQC_RUSCODE=USERS.US_CODE(+) "
            strSql += "  AND IQC_QUERYREPLID       IS NOT NULL "
            strSql += "UNION ALL "
            ' Each file detail row with status W becomes its own 'EXTSUBMIT' entry with query type
            ' 'E'. Its IDC_TYPE fills IQC_TYPE, so the outer type filter also applies to it.
            strSql += "SELECT 'EXTSUBMIT' TYPE, "
            strSql += "  INS_FILEDETL.IDC_REMARKS QUERY, "
            strSql += "  IDD_DATE QDATE, "
            strSql += "  '' IQC_US_CODE, "
            strSql += "  '' IQC_USERTYPE, "
            strSql += "  'E' IQC_QUERYTYPE, "
            strSql += "  ''IQC_QUERYASKTO, "
            strSql += "  IDN_SEQUENCE IQN_SEQUENCE, "
            strSql += "  '' USC_NAME, "
            strSql += "  IDC_TYPE IQC_TYPE , "
            strSql += "  INS_FILEDETL.IQC_SLNO, "
            strSql += "  INS_FILEDETL.MH_CODE, "
            strSql += "  IDC_FILEPATH FILEPATH "
            strSql += "FROM INS_FILEDETL "
            strSql += "WHERE INS_FILEDETL.IDC_TYPE = ? "
            objCmd.Parameters.AddWithValue("?", If(Type, ""))
            strSql += "AND INS_FILEDETL.IDC_STATUS ='W'"
            strSql += "  ) "
            strSql += "WHERE IQC_TYPE= ? "
            objCmd.Parameters.AddWithValue("?", If(Type, ""))
            strSql += "AND IQC_SLNO  = ? "
            objCmd.Parameters.AddWithValue("?", If(Slno, ""))
            ' These filters are literals, so they add no parameter and leave the binding order
            ' unchanged.
            If Query_flg = "E" Then
                strSql += " AND IQC_QUERYTYPE='E' "
            ElseIf Query_flg = "I" Then
                strSql += " AND NVL(IQC_QUERYTYPE,'I')='I' "
            End If
            strSql += "AND MH_CODE   = ? "
            ' A missing "HoCode" session value makes ToString throw. The Catch then returns
            ' Nothing.
            objCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            ' Within one sequence, the text sort puts 'ASK' before 'EXTSUBMIT' before 'REP'.
            strSql += "ORDER BY SEQUENCE, "
            strSql += "  TYPE"

            objCmd.CommandText = strSql
            Using dr As OleDbDataReader = objCmd.ExecuteReader
                dtQuery.Load(dr)
            End Using
            objCon.Close()

            Return dtQuery
        Catch ex As Exception
            ' Callers get Nothing on error, not an empty table, and must check for it.
            clsAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and failure, so the connection is released even when Open or the
            ' reader throws.
            objCmd.Dispose()
            objCon.Dispose()
        End Try


    End Function
End Class
