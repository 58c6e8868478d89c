' Builds and runs one query that lists active anesthesia types with a room category, amount,
' percentage and a derived PercentAmount, and returns the rows as a DataTable. GetAnesthesiaTYpe
' picks one of two SQL shapes. When a scheme code is given, every value comes from scalar
' subqueries that try the scheme tables first and then fall back to the general tables; otherwise
' anesthesia types are outer-joined to the general anesthesia and room category tables. Both
' shapes read the hospital code from the current web session, so the call needs an active
' HttpContext with session state. Results are capped by ROWNUM, and any failure is logged and
' yields Nothing instead of a table.
Imports System
Imports System.Data
Imports System.Data.OleDb


Imports FentaVo.Sysatro.CAS.Core
Imports System.Web

Partial Public Class PAssessmentDAL

#Region "GetAnesthesiaTYpe"



    'sRoomCatCode = Room Category Code
    '@DATE:16 JAN 2009
    '@DESC:Get anesthesia type based on the specified values
    '      1. By Dafault will get all anesthesia type
    '      2. If ScCode is specified, will get the Anesthesia type based on the matched schema code
    '         2.1 ScCode,@AnCode,@SurgeryCodeFilter = Ankle Replacement and @RoomCatCode = 1,
    '            Will returns the percent amount of surgical scheme by selected specified Room Category
    Public Function GetAnesthesiaTYpe(Optional ByVal sFilterConditions As String = "", Optional ByVal sSurgeryCodeFilter As String = "", Optional ByVal sRoomCatCode As String = "", Optional ByVal ScCode As String = "", Optional ByVal AnCode As String = "") As DataTable
        Dim objAppSettings As AppSettings
        Dim dtMain As DataTable
        Dim sbSQL As String = ""
        Dim cmd As OleDbCommand
        Dim connection As OleDbConnection
        '
        objAppSettings = New AppSettings
        connection = New OleDbConnection
        '
        cmd = New OleDbCommand
        dtMain = New DataTable
        '
        Try
            ' The connection string is read from AppSettings on each call. The connection stays
            ' open only until the reader has filled the table, and the Finally block disposes it
            ' on the failure path as well.
            connection.ConnectionString = objAppSettings.GetConnectionString()
            connection.Open()
            cmd.Connection = connection
            ' Single quotes are doubled so each value stays inside its SQL string literal, for
            ' example O'Neil becomes O''Neil. These four values must be escaped before any
            ' concatenation below. An argument passed as Nothing throws here and ends in the
            ' Catch, which returns Nothing.
            sSurgeryCodeFilter = sSurgeryCodeFilter.Replace("'", "''")
            sRoomCatCode = sRoomCatCode.Replace("'", "''")
            ScCode = ScCode.Replace("'", "''")
            AnCode = AnCode.Replace("'", "''")
            ' A non-blank scheme code selects the scheme-aware query. Any other value, including
            ' whitespace only, falls through to the joined query in the Else part.
            If ScCode.Trim.Length > 0 Then
                sbSQL = " SELECT  A.ANC_DESC, "
                sbSQL &= "       A.AN_CODE, "
                sbSQL &= "       A.ANC_ALIAS, "
                ' The room category columns come from scalar subqueries keyed only by the room
                ' category code, so every returned row carries the same ROOMCATEGORY and
                ' RCSHORTNAME, or null when the code matches nothing.
                sbSQL &= "       (SELECT ROOMCATEGORY.RCC_DESC "
                sbSQL &= "          FROM ROOMCATEGORY "
                sbSQL &= "         WHERE ROOMCATEGORY.rc_code = '" & sRoomCatCode.Trim & "') "
                sbSQL &= "          ROOMCATEGORY, "
                sbSQL &= "       (SELECT ROOMCATEGORY.RCC_ALIAS "
                sbSQL &= "          FROM ROOMCATEGORY "
                sbSQL &= "         WHERE ROOMCATEGORY.rc_code = '" & sRoomCatCode.Trim & "') "
                sbSQL &= "          RCSHORTNAME, "
                ' AMT and PER are the scheme amount and percent for this anesthesia type, surgery,
                ' room category, session hospital code and scheme. NVL turns a missing row into 0.
                ' A subquery that matches more than one row makes Oracle raise an error, which
                ' lands in the Catch.
                sbSQL &= "       NVL ( "
                sbSQL &= "          (SELECT SURANESTHSCHEME.SRN_AMOUNT "
                sbSQL &= "             FROM SURANESTHSCHEME "
                sbSQL &= "            WHERE     SURANESTHSCHEME.AN_CODE = A.AN_CODE "
                sbSQL &= "                  AND SURANESTHSCHEME.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                  AND SURANESTHSCHEME.SR_CODE = '" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                  AND SURANESTHSCHEME.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
                sbSQL &= "                  AND SURANESTHSCHEME.SC_CODE = '" & ScCode.Trim & "'), "
                sbSQL &= "          0) "
                sbSQL &= "          AMT, "
                sbSQL &= "       NVL ( "
                sbSQL &= "          (SELECT SURANESTHSCHEME.SRN_PER "
                sbSQL &= "             FROM SURANESTHSCHEME "
                sbSQL &= "            WHERE     SURANESTHSCHEME.AN_CODE = A.AN_CODE "
                sbSQL &= "                  AND SURANESTHSCHEME.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                  AND SURANESTHSCHEME.SR_CODE = '" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                  AND SURANESTHSCHEME.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
                sbSQL &= "                  AND SURANESTHSCHEME.SC_CODE = '" & ScCode.Trim & "'), "
                sbSQL &= "          0) "
                sbSQL &= "          PER, "
                ' PercentAmount is decided in four tiers, checked in order: a positive scheme
                ' percent of the scheme operation amount, then a positive fixed scheme amount,
                ' then a positive general percent of the general operation amount, and finally the
                ' general fixed amount, which defaults to 0.
                sbSQL &= "       CASE "
                sbSQL &= "          WHEN NVL ( "
                sbSQL &= "                  (SELECT SURANESTHSCHEME.SRN_PER "
                sbSQL &= "                     FROM SURANESTHSCHEME "
                sbSQL &= "                    WHERE     SURANESTHSCHEME.AN_CODE = A.AN_CODE "
                sbSQL &= "                          AND SURANESTHSCHEME.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                          AND SURANESTHSCHEME.SR_CODE = '" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                          AND SURANESTHSCHEME.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
                sbSQL &= "                          AND SURANESTHSCHEME.SC_CODE = '" & ScCode.Trim & "'), "
                sbSQL &= "                  0) > 0 "
                sbSQL &= "          THEN "
                ' The outer nvl covers a missing scheme operation row: the subquery yields null,
                ' the product is null, and the result becomes 0. The inner NVL only replaces a
                ' null amount on an existing row. Example: an operation amount of 2000 and a
                ' percent of 15 give 2000 * 15 / 100 = 300.
                sbSQL &= "             nvl(( ( (SELECT NVL (SUROPERATIONscheme.SRN_AMOUNT, 0) "
                sbSQL &= "                    FROM SUROPERATIONscheme "
                sbSQL &= "                   WHERE     SUROPERATIONscheme.SR_CODE = '" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                         AND SUROPERATIONscheme.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                         AND SUROPERATIONSCHEME.SC_CODE = '" & ScCode.Trim & "' "
                sbSQL &= "                         AND SUROPERATIONscheme.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "') "
                sbSQL &= "                * NVL ( "
                sbSQL &= "                     (SELECT SURANESTHSCHEME.SRN_PER "
                sbSQL &= "                        FROM SURANESTHSCHEME "
                sbSQL &= "                       WHERE     SURANESTHSCHEME.AN_CODE = A.AN_CODE "
                sbSQL &= "                             AND SURANESTHSCHEME.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                             AND SURANESTHSCHEME.SR_CODE = '" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                             AND SURANESTHSCHEME.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
                sbSQL &= "                             AND SURANESTHSCHEME.SC_CODE = '" & ScCode.Trim & "'), "
                sbSQL &= "                     0)) "
                sbSQL &= "              / 100),0) "
                sbSQL &= "          ELSE "
                ' Reached only when the scheme percent is 0 or missing. A positive fixed scheme
                ' amount is then returned unchanged.
                sbSQL &= "                  case when   NVL ( "
                sbSQL &= "                  (SELECT SURANESTHSCHEME.SRN_AMOUNT "
                sbSQL &= "                     FROM SURANESTHSCHEME "
                sbSQL &= "                    WHERE     SURANESTHSCHEME.AN_CODE = A.AN_CODE "
                sbSQL &= "                          AND SURANESTHSCHEME.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                          AND SURANESTHSCHEME.SR_CODE = '" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                          AND SURANESTHSCHEME.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
                sbSQL &= "                          AND SURANESTHSCHEME.SC_CODE = '" & ScCode.Trim & "'),0)>0 "
                sbSQL &= "                          then  "
                sbSQL &= "                  NVL ( "
                sbSQL &= "                  (SELECT SURANESTHSCHEME.SRN_AMOUNT "
                sbSQL &= "                     FROM SURANESTHSCHEME "
                sbSQL &= "                    WHERE     SURANESTHSCHEME.AN_CODE = A.AN_CODE "
                sbSQL &= "                          AND SURANESTHSCHEME.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                          AND SURANESTHSCHEME.SR_CODE = '" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                          AND SURANESTHSCHEME.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
                sbSQL &= "                          AND SURANESTHSCHEME.SC_CODE = '" & ScCode.Trim & "'),0) "
                sbSQL &= "                  else "
                ' With no usable scheme entry, the general SURANESTH and SUROPERATION tables are
                ' read. They are matched on anesthesia type, surgery, room category and hospital
                ' code, with no scheme code.
                sbSQL &= "                              case when  NVL ( "
                sbSQL &= "                                  (SELECT SURANESTH.SRN_PER "
                sbSQL &= "                                     FROM SURANESTH "
                sbSQL &= "                                    WHERE     SURANESTH.AN_CODE = A.AN_CODE "
                sbSQL &= "                                          AND SURANESTH.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                                          AND SURANESTH.SR_CODE = '" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                                          AND SURANESTH.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
                sbSQL &= "                                        ), "
                sbSQL &= "                                  0) > 0 "
                sbSQL &= "                          THEN "
                ' Same percent-of-operation calculation as the scheme tier. A missing general
                ' operation row makes the product null, and the outer nvl turns it into 0.
                sbSQL &= "                          nvl(( (SELECT NVL (SUROPERATION.SRN_AMOUNT, 0)  "
                sbSQL &= "                                   FROM suroperation  "
                sbSQL &= "                                  WHERE     SUROPERATION.SR_CODE ='" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                                        AND SUROPERATION.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                                        AND SUROPERATION.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "')  "
                sbSQL &= "                               *  NVL ( "
                sbSQL &= "                                  (SELECT SURANESTH.SRN_PER "
                sbSQL &= "                                     FROM SURANESTH "
                sbSQL &= "                                    WHERE     SURANESTH.AN_CODE = A.AN_CODE "
                sbSQL &= "                                          AND SURANESTH.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                                          AND SURANESTH.SR_CODE = '" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                                          AND SURANESTH.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
                sbSQL &= "                                        ), "
                sbSQL &= "                                  0) )  "
                sbSQL &= "                             / 100,0) "
                sbSQL &= "                          else "
                sbSQL &= "                          NVL ( "
                sbSQL &= "                                  (SELECT SURANESTH.SRN_AMOUNT "
                sbSQL &= "                                     FROM SURANESTH "
                sbSQL &= "                                    WHERE     SURANESTH.AN_CODE = A.AN_CODE "
                sbSQL &= "                                          AND SURANESTH.RC_CODE = '" & sRoomCatCode.Trim & "' "
                sbSQL &= "                                          AND SURANESTH.SR_CODE = '" & sSurgeryCodeFilter.Trim & "' "
                sbSQL &= "                                          AND SURANESTH.SRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
                sbSQL &= "                                          ),0) "
                sbSQL &= "                          end "
                sbSQL &= "                  end  "
                sbSQL &= "       END "
                sbSQL &= "          AS PercentAmount "
                ' Only anesthesia types marked active with ANC_STATUS = 'Y' are listed.
                sbSQL &= "  FROM ANESTYPE A "
                sbSQL &= " WHERE A.ANC_STATUS = 'Y' "
                ' An anesthesia code narrows the result to that single type.
                If AnCode.Trim.Length > 0 Then
                    sbSQL &= " and  A.AN_CODE='" & AnCode.Trim & "' "
                End If
                If sFilterConditions.Trim.Length > 0 Then
                    ' Both sides are uppercased, so the match is a case-insensitive substring
                    ' search. For example, gen becomes '%GEN%' and matches General. This parameter
                    ' is quote-escaped here rather than with the others above.
                    sbSQL &= " AND UPPER(A.ANC_DESC) LIKE '%" & sFilterConditions.Trim.ToUpper().Replace("'", "''") & "%' "
                End If
                sbSQL &= "ORDER BY A.ANC_DESC "
            Else
                ' Without a scheme code, each anesthesia type is joined to its general SURANESTH
                ' rows, so one type can appear once per surgery and room category combination it
                ' has.
                sbSQL = " SELECT A.ANC_DESC, "
                sbSQL &= "         A.AN_CODE, "
                sbSQL &= "         C.RCC_DESC ROOMCATEGORY, "
                sbSQL &= "         C.RCC_ALIAS RCSHORTNAME, "
                sbSQL &= "         A.ANC_ALIAS, "
                sbSQL &= "         NVL (B.SRN_AMOUNT, 0) AMT, "
                sbSQL &= "         NVL (B.SRN_PER, 0) PER, "
                ' DECODE returns 0 when the percent is 0 or missing, even if AMT is set. Otherwise
                ' it returns the operation amount times the percent over 100; for example, 5000 at
                ' 20 percent gives 1000. Unlike the scheme branch, a fixed amount is never copied
                ' into PercentAmount.
                sbSQL &= "         DECODE ( "
                sbSQL &= "            NVL (B.SRN_PER, 0), "
                sbSQL &= "            0, 0, "
                sbSQL &= "            nvl(( ( (SELECT NVL (SUROPERATION.SRN_AMOUNT, 0) "
                sbSQL &= "                   FROM suroperation "
                sbSQL &= "                  WHERE     SUROPERATION.SR_CODE = B.SR_CODE "
                sbSQL &= "                        AND SUROPERATION.RC_CODE = B.RC_CODE "
                sbSQL &= "                        AND SUROPERATION.SRC_MHCODE = B.SRC_MHCODE) "
                sbSQL &= "               * B.SRN_PER) "
                sbSQL &= "             / 100),0)) "
                sbSQL &= "            AS PercentAmount "
                sbSQL &= "    FROM ANESTYPE A, SURANESTH B, ROOMCATEGORY C "
                sbSQL &= "   WHERE     A.ANC_STATUS = 'Y' "
                ' (+) is Oracle's outer-join marker. Anesthesia types without a SURANESTH row
                ' still appear, with null B and C columns that NVL turns into 0 amounts.
                sbSQL &= "         AND A.AN_CODE = B.AN_CODE(+) "
                sbSQL &= "         AND B.RC_CODE = C.RC_CODE(+) "
                If AnCode.Trim.Length > 0 Then
                    sbSQL &= " and  A.AN_CODE='" & AnCode.Trim & "' "
                End If
                ' A condition on B.SR_CODE rejects the null B columns of unmatched types, so once
                ' a surgery code is given, only types with a SURANESTH row for that surgery
                ' remain.
                If sSurgeryCodeFilter.Trim.Length > 0 Then
                    sbSQL &= "     AND B.SR_CODE= '" & sSurgeryCodeFilter.Trim & "' "
                End If
                If sFilterConditions.Trim.Length > 0 Then
                    sbSQL &= " AND UPPER(A.ANC_DESC) LIKE '%" & sFilterConditions.Trim.ToUpper().Replace("'", "''") & "%' "
                End If
                ' The Integer Length is converted to Boolean, so any non-zero length counts as
                ' true. Like the surgery filter, this condition drops types that have no matching
                ' room category row.
                If sRoomCatCode.Trim.Length Then
                    sbSQL &= "    AND  C.RC_CODE='" & sRoomCatCode.Trim & "' "
                End If
                sbSQL &= "ORDER BY A.ANC_DESC "
            End If
            ' The sorted query is wrapped before ROWNUM is applied, so the limit keeps the first
            ' 99 rows in description order. ROWNUM in the same SELECT as ORDER BY would be
            ' assigned before sorting.
            sbSQL = "SELECT * FROM (" & sbSQL & ") WHERE ROWNUM < 100"
            cmd.CommandText = sbSQL
            ' DataTable.Load reads every row and builds its columns from the reader's schema. The
            ' Using block closes the reader before the connection is closed.
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dtMain.Load(reader)
            End Using
            connection.Close()
            ' Returning inside Try still runs the Finally block, so the command and connection are
            ' disposed after the table is handed back.
            Return dtMain
        Catch ex As Exception
            ' The log entry records the class name, the method name, the exception message and the
            ' request's raw URL, and the exception object itself is passed to SaveTextToFile.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name _
                                 & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " _
                                 & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl _
                                 & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on any error, such as invalid SQL, a
            ' missing session or a multi-row subquery, so they must check the result before using
            ' it.
            Return Nothing
        Finally
            ' Runs on both the success and failure paths, releasing the command and the connection
            ' whether or not the query completed.
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function

#End Region


End Class
