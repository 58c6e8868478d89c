' Reads and writes blood component transfusion monitoring records for a patient admission through
' OLE DB, using Oracle SQL. The data is a header row in BLOODCOMPTRANSFMONITOR keyed by BMN_SLNO,
' plus vital-sign rows in BLOODCOMPTRANSFMONITORVITAL keyed by BMN_SLNO and a running BMN_CNT.
' SaveBloodTransfusionMon inserts, updates or deletes a header and its vitals inside one
' transaction, chosen by a mode letter. The load, search and check functions each open their own
' connection, fill a DataTable and return it. Every method binds values by position through
' SetParameters, and reads session values and the request URL from the current HTTP context, so
' they expect to run inside a web request.
Imports System
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core
Public Class NSBloodTransfusionMonitoringDAL

#Region "Variables"
    Dim _appSetting As AppSettings = New AppSettings()
    Dim _oleDbTrans As OleDbTransaction
#End Region

    ''' <summary>
    ''' Replaces the command's parameters with one positional parameter per value, so one command
    ''' object can run several statements in turn. OLE DB ignores the "?" name and binds strictly in
    ''' order, so the value order must match the order of ? markers in the SQL text. Nothing is sent
    ''' as DBNull.Value, so an unset DTO field is written as a database NULL. Called with no values,
    ''' it only clears the previous statement's parameters.
    ''' </summary>
    Private Shared Sub SetParameters(ByVal com As OleDbCommand, ByVal ParamArray values() As Object)
        com.Parameters.Clear()
        For Each value As Object In values
            com.Parameters.AddWithValue("?", If(value, DBNull.Value))
        Next
    End Sub

#Region "SaveBloodTransfusionMon"
    ''' <summary>
    ''' Mode "S" inserts a new header and its vitals. Mode "E" updates the newest header for the
    ''' patient, admission and bag, then updates or adds vitals by position. Mode "D" deletes that
    ''' header with its vitals. Any other mode, including the default empty string, runs no
    ''' statement but still commits and returns True. All statements share one transaction, so a
    ''' failing vital row also undoes the header work. Errors are logged and reported as False.
    ''' </summary>
    Public Function SaveBloodTransfusionMon(ByVal NSBloodTransDto As NSBloodTransfusionMonitoringDto, ByVal _NSBldTrnsVitals As List(Of NSBloodTransfusionMonitoringDto), Optional ByVal mode As String = "") As Boolean

        ' Cmd is an AppSettings instance, used here for the connection string and the error log
        ' rather than as a database command.
        Dim Cmd As New AppSettings()

        Dim Con As New OleDbConnection
        Dim com As New OleDbCommand

        Dim sqltxn As OleDbTransaction
        Dim slno As String
        Dim Cnt As Integer = 0
        Dim sql As String = ""
        Dim code As String = ""
        Dim Save As Boolean
        '-------------------Vitalssssss-----------
        Dim vSlno As Integer = 1
        Dim VitSlno As String = ""

        ' vSlno (insert mode) and vCnt1 (edit mode) both start at 1, so vital rows get BMN_CNT 1,
        ' 2, 3… in the order of _NSBldTrnsVitals.
        Dim vCnt1 As Integer = 1
        Try
            Con.ConnectionString = Cmd.GetConnectionString()
            Con.Open()
            com.Connection = Con
            ' From here on, every statement must carry sqltxn; OleDb refuses to execute a command
            ' without it while the connection has a pending transaction.
            sqltxn = Con.BeginTransaction()
            com.Transaction = sqltxn

            If mode = "S" Then

                With NSBloodTransDto
                    'BLOOD COMPONENT TRANSFUSION MONITOR

                    com.CommandText = "LOCK TABLE BLOODCOMPTRANSFMONITOR IN EXCLUSIVE MODE"
                    ' The exclusive lock lasts until commit or rollback, so two concurrent saves
                    ' cannot read the same maximum and insert the same BMN_SLNO.
                    com.ExecuteNonQuery()
                    sql = "Select nvl(max(BMN_SLNO),0) BMNSLNO from BLOODCOMPTRANSFMONITOR "
                    com.CommandText = sql
                    ' The new serial is the current maximum plus one. On an empty table nvl gives
                    ' 0, so the first record gets 1; if the maximum is 41, the new header gets 42.
                    ' The sum is stored as a string and later written into the SQL text.
                    slno = com.ExecuteScalar + 1
                    ' The serial and both bag dates go into the SQL text directly. The dates are
                    ' formatted day/month/year with the invariant culture, so to_date parses them
                    ' whatever the web server's culture is. The other twenty columns are bound,
                    ' and BMD_EDDATE takes the database clock.
                    sql = " INSERT INTO ""BLOODCOMPTRANSFMONITOR"" ( BMN_SLNO,BC_CODE,BMC_CONTRANTAKEN, BG_CODE, BMC_BAGNO, "
                    sql &= " BMD_BAGDATEOFCOLLECTION, BMD_BAGDATEOFEXPIRY,BMC_BAGBGCODE,BMC_FOLLOWINSTRUCT, BMC_CHILLS,"
                    sql &= " BMC_FEVER , BMC_URTICARIA ,BMC_PAINATTRANSFUSION , BMC_DYSPNOEA , BMC_HYPOTENSION ,BMC_SHOCK ,"
                    sql &= " BMC_HEMOGLOBINURIA , BMC_OLIGURIAANURIA , US_CODE , "
                    sql &= " BMD_EDDATE , PT_NO , IP_NO , DO_CODE , MH_CODE ) VALUES ( " _
                              & "'" & slno & "',?,?, ?, ?,to_date('" & .BAGDATEOFCOLLECTION.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),to_date('" & .BAGDATEOFEXPIRY.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),?, ?, ?," _
                              & "?, ?,?, ?,?, ?,?, ? ,?, sysdate,?,?,?,?) "
                    com.CommandText = sql
                    ' The twenty values follow the column list: component, BMC_CONTRANTAKEN,
                    ' BG_CODE, bag number, BMC_BAGBGCODE after the dates, the nine reaction flags,
                    ' the session user, PT_NO, IP_NO, DO_CODE, and the session hoCode as MH_CODE.
                    SetParameters(com, .BLDCOMPONENT, .CONTRANTAKEN, .BGCODE, .BAGNO, .BAGBGCODE, .FOLLOWINSTRUCT, .CHILLS, _
                                  .FEVER, .URTICARIA, .PAINATTRANSFUSION, .DYSPNOEA, .HYPOTENSION, .SHOCK, .HEMOGLOBINURIA, .OLIGURIAANURIA, _
                                  HttpContext.Current.Session("UserCode"), .PTNO, .IPNO, .DOCODE, HttpContext.Current.Session("hoCode"))
                    com.ExecuteNonQuery()

                End With

                ' Each vitals entry becomes one row under the new serial, with its fields trimmed;
                ' an empty list saves the header alone.
                For Each V_iCARESchRecall As NSBloodTransfusionMonitoringDto In _NSBldTrnsVitals
                    'VITALS 
                    sql = "INSERT INTO BLOODCOMPTRANSFMONITORVITAL(BMN_SLNO,BMN_CNT,BMD_TIME ,BMN_PULSE ,BMN_BP ,BMN_TEMP,BMN_RESP  ) VALUES ( "
                    sql &= "'" & slno & "','" & vSlno & "',?,?,"
                    sql &= "?,?,?)"

                    com.CommandText = sql
                    SetParameters(com, Trim(V_iCARESchRecall.TIME), Trim(V_iCARESchRecall.PULSE), Trim(V_iCARESchRecall.BP), Trim(V_iCARESchRecall.TEMP), Trim(V_iCARESchRecall.RESP))
                    com.ExecuteNonQuery()
                    vSlno += 1
                Next


            ElseIf mode = "E" Then

                With NSBloodTransDto
                    'BLOOD COMPONENT TRANSFUSION MONITOR

                    sql = "Select nvl(max(BMN_SLNO),0) BMNSLNO from BLOODCOMPTRANSFMONITOR WHERE  " & _
                     "PT_NO=? AND IP_NO=? AND BMC_BAGNO=?"

                    ' The edit lookup takes the highest serial matching patient, admission and bag
                    ' number. If nothing matches, nvl yields 0 and the header update below changes
                    ' no row.
                    com.CommandText = sql
                    SetParameters(com, .PTNO, .IPNO, .BAGNO)
                    slno = com.ExecuteScalar()

                    ' Writes the same fields as the insert, except that PT_NO, IP_NO and MH_CODE
                    ' stay unchanged. BMD_EDDATE is reset to sysdate, which makes this the latest
                    ' record for the max-date lookups in the load functions. US_CODE becomes the
                    ' current session user.
                    sql = " UPDATE  BLOODCOMPTRANSFMONITOR SET BC_CODE=?, BMC_CONTRANTAKEN  = ?, BMC_BAGNO = ?, BMD_BAGDATEOFCOLLECTION = " _
                        & "TO_DATE('" & .BAGDATEOFCOLLECTION.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'), " _
                        & " BMD_BAGDATEOFEXPIRY=TO_DATE('" & .BAGDATEOFEXPIRY.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),BMC_BAGBGCODE=?,BMC_FOLLOWINSTRUCT=?," _
                        & " BMC_CHILLS=?,BMC_FEVER=?,BMC_URTICARIA=?,BMC_PAINATTRANSFUSION=? ," _
                         & " BMC_DYSPNOEA=?,BMC_HYPOTENSION=?,BMC_SHOCK=?," _
                        & " BG_CODE=?,US_CODE=?,"
                    sql &= " BMC_HEMOGLOBINURIA=?,BMC_OLIGURIAANURIA=? ,BMD_EDDATE=sysdate,DO_CODE=?"


                    sql += " WHERE "
                    sql &= " BMN_SLNO = '" + slno + "' AND "
                    sql &= " PT_NO=? AND IP_NO=?"

                    com.CommandText = sql
                    ' Nineteen values: seventeen for the SET clause in its order (BG_CODE and the
                    ' session user come after BMC_SHOCK), then PT_NO and IP_NO for the WHERE
                    ' clause.
                    SetParameters(com, .BLDCOMPONENT, .CONTRANTAKEN, .BAGNO, .BAGBGCODE, .FOLLOWINSTRUCT, _
                                  .CHILLS, .FEVER, .URTICARIA, .PAINATTRANSFUSION, .DYSPNOEA, .HYPOTENSION, .SHOCK, _
                                  .BGCODE, HttpContext.Current.Session("UserCode"), .HEMOGLOBINURIA, .OLIGURIAANURIA, .DOCODE, _
                                  .PTNO, .IPNO)
                    com.ExecuteNonQuery()
                End With

                For Each V_iCARESchRecall As NSBloodTransfusionMonitoringDto In _NSBldTrnsVitals
                    ' VITAL

                    sql = "UPDATE  BLOODCOMPTRANSFMONITORVITAL SET BMD_TIME=? ,BMN_PULSE=? ,BMN_BP =?,BMN_TEMP=?,BMN_RESP=? "
                    sql &= "where BMN_SLNO='" & slno & "'AND BMN_CNT='" & vCnt1 & "'"

                    com.CommandText = sql
                    SetParameters(com, Trim(V_iCARESchRecall.TIME), Trim(V_iCARESchRecall.PULSE), Trim(V_iCARESchRecall.BP), Trim(V_iCARESchRecall.TEMP), Trim(V_iCARESchRecall.RESP))
                    ' Upsert by position: entry n updates the vital row with BMN_CNT = n, and is
                    ' inserted if that row does not exist. With three stored rows and five
                    ' entries, entries 1–3 update and 4–5 insert; with five stored rows and three
                    ' entries, rows 4 and 5 are left as they were.
                    If com.ExecuteNonQuery() = 0 Then
                        com.CommandText = "INSERT INTO BLOODCOMPTRANSFMONITORVITAL(BMN_SLNO,BMN_CNT,BMD_TIME ,BMN_PULSE ,BMN_BP ,BMN_TEMP,BMN_RESP  ) VALUES (?,?,?,?,?,?,?)"
                        ' The insert replaces both the command text and the parameters, so all
                        ' seven values are bound again, including the serial and counter.
                        SetParameters(com, slno, vCnt1, Trim(V_iCARESchRecall.TIME), Trim(V_iCARESchRecall.PULSE), Trim(V_iCARESchRecall.BP), Trim(V_iCARESchRecall.TEMP), Trim(V_iCARESchRecall.RESP))
                        com.ExecuteNonQuery()
                    End If
                    vCnt1 += 1

                Next
            ElseIf mode = "D" Then

                With NSBloodTransDto
                    'BLOOD COMPONENT TRANSFUSION MONITOR


                    sql = "Select nvl(max(BMN_SLNO),0) BMNSLNO from BLOODCOMPTRANSFMONITOR WHERE  " & _
                     "PT_NO=? AND IP_NO=? AND BMC_BAGNO=? "
                    com.CommandText = sql
                    SetParameters(com, .PTNO, .IPNO, .BAGNO)
                    slno = com.ExecuteScalar()

                    ' Delete mode finds the serial the same way as edit mode and writes it back to
                    ' the DTO's SLNO, so the caller's object holds the serial that was deleted.
                    .SLNO = slno

                    'BLOODCOMPONENTTRANSFUSIONVITAL
                    sql = " DELETE From BLOODCOMPTRANSFMONITORVITAL where  BMN_SLNO= '" + .SLNO + "'"
                    com.CommandText = sql
                    ' This statement has no markers, so the call only clears the three lookup
                    ' parameters. Vitals are deleted before the header, and both deletions stand
                    ' or fall together in the transaction.
                    SetParameters(com)
                    Cnt = com.ExecuteNonQuery()

                    'BLOODCOMPONENTTRANSFUSION
                    sql = " DELETE From BLOODCOMPTRANSFMONITOR where  BMN_SLNO= '" + .SLNO + "' AND  " & _
                         " PT_NO=? AND IP_NO=?"
                    com.CommandText = sql
                    SetParameters(com, .PTNO, .IPNO)
                    Cnt = com.ExecuteNonQuery()
                End With

            End If

            ' The commit must come before Close, because closing a connection with a pending
            ' transaction rolls its changes back.
            sqltxn.Commit()
            Con.Close()

            Save = True

        Catch ex As Exception
            ' sqltxn is set only after BeginTransaction succeeds; a failure before that, such as
            ' an unreachable database, skips the rollback.
            If sqltxn IsNot Nothing Then
                If sqltxn IsNot Nothing Then sqltxn.Rollback()
            End If
            ' Logs the class, method, exception message and request URL; the caller learns of the
            ' failure only through the False result.
            Cmd.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Save = False
        Finally
            ' Runs on both paths; disposing the connection also closes it when an exception
            ' skipped the Close above.
            com.Dispose()
            Con.Dispose()
        End Try
        Return Save
    End Function
#End Region

    ''' <summary>
    ''' Returns the active components (BCC_STATUS 'Y') with upper-cased name and alias, ordered by
    ''' component name, along with expiry and default-volume columns. Returns Nothing after logging
    ''' if the query fails.
    ''' </summary>
    Public Function LoadBloodComponent() As DataTable
        Dim dt As New DataTable
        Dim obj As New AppSettings
        Dim Con As New OleDbConnection
        Dim Com As New OleDbCommand
        Dim sqlTxt As String = ""

        Try
            Con.ConnectionString = obj.GetConnectionString()
            Con.Open()
            Com.Connection = Con
            sqlTxt = "select BC_CODE, upper(BCC_COMPONENTNAME) BCC_COMPONENTNAME, upper(BCC_ALIAS) BCC_ALIAS, BCC_EXPTYPE, BCN_EXPLIMIT, BCN_DefaultBloodVolume,BCC_STATUS from bloodcomponent where BCC_STATUS='Y' and 1=1 "
            sqlTxt &= "order by BCC_COMPONENTNAME"
            Com.CommandText = sqlTxt
            ' DataTable.Load reads the whole result, and the Using block closes the reader before
            ' Finally disposes the connection.
            Using Dr As OleDbDataReader = Com.ExecuteReader()
                dt.Load(Dr)
            End Using
            Return dt

        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            Com.Dispose()
            Con.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Looks up a bag by its final bag number within the session's HoCode hospital. It joins stock
    ''' detail to its stock header for the process date and to BloodGroup for the group alias and
    ''' code; dates come back as text.
    ''' </summary>
    Public Function LoadBloodBagdetails(ByVal bagno As String) As DataTable
        Dim obj As New AppSettings
        Dim Con As New OleDbConnection
        Dim Com As New OleDbCommand
        Dim sqlTxt As String = ""
        Dim dt As New DataTable
        Try
            Con.ConnectionString = obj.GetConnectionString()
            Con.Open()
            Com.Connection = Con
            sqlTxt = " SELECT BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO, "
            sqlTxt &= "       TO_CHAR (BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSDATE, ' DD/MM/YYYY') BCSH_PROCESSDATE, "
            sqlTxt &= "       TO_CHAR (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE, ' DD/MM/YYYY') BCSH_EXPIRYDATE, "
            sqlTxt &= "       BloodGroup.BGC_ALIAS BLDGRP,BloodGroup.BG_CODE "
            sqlTxt &= "  FROM BLOODCOMPONENTSTOCKDETAIL, "
            sqlTxt &= "       BLOODCOMPONENTSTOCKHEADER, "
            sqlTxt &= "       BloodGroup "
            sqlTxt &= " WHERE BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSCODE = "
            sqlTxt &= "       BLOODCOMPONENTSTOCKDETAIL.BCSD_HEADERCODE "
            sqlTxt &= "       AND BloodGroup.BG_CODE = BLOODCOMPONENTSTOCKDETAIL.BCSH_BG_CODE "
            sqlTxt &= "       AND BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO =? "
            ' ROWNUM caps the result at 50 rows; with no ORDER BY, the rows kept are whichever the
            ' database returns first.
            sqlTxt &= "       AND ROWNUM <= 50 and BLOODCOMPONENTSTOCKDETAIL.MH_CODE=? "

            Com.CommandText = sqlTxt
            SetParameters(Com, bagno, HttpContext.Current.Session("HoCode"))
            Using Dr As OleDbDataReader = Com.ExecuteReader()
                dt.Load(Dr)

            End Using
            Return dt

        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            Com.Dispose()
            Con.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Lists every header for a patient admission with its component name, ordered by serial. The
    ''' (+) outer join keeps a header whose BC_CODE has no component row, with a null name.
    ''' </summary>
    Public Function SearchBloodTransfusion(ByVal _Filter As String, ByVal _ptno As String, ByVal _ipno As String) As DataTable
        Dim obj As New AppSettings
        Dim Con As New OleDbConnection
        Dim Com As New OleDbCommand
        Dim Dr As OleDbDataReader
        Dim sqlTxt As String = ""
        Dim dt As New DataTable
        Try
            Con.ConnectionString = obj.GetConnectionString()
            Con.Open()
            Com.Connection = Con
            sqlTxt = " SELECT   BLOODCOMPTRANSFMONITOR.BMN_SLNO ,BLOODCOMPONENT.BC_CODE,BLOODCOMPONENT.BCC_COMPONENTNAME BCC_COMPONENTNAME, TO_CHAR(BLOODCOMPTRANSFMONITOR.BMD_EDDATE ,'dd/mm/yyyy') BMD_EDDATE, BMC_CONTRANTAKEN , BMC_BAGNO , to_char(BMD_BAGDATEOFCOLLECTION,'dd/MM/yyyy') BMD_BAGDATEOFCOLLECTION,"
            sqlTxt &= "to_char(BMD_BAGDATEOFEXPIRY ,'dd/MM/yyyy') BMD_BAGDATEOFEXPIRY ,BMC_FOLLOWINSTRUCT ,  "
            sqlTxt &= "BMC_CHILLS ,BMC_FEVER,BMC_URTICARIA,BMC_PAINATTRANSFUSION ,BMC_DYSPNOEA,BMC_HYPOTENSION,BMC_SHOCK ,  "
            sqlTxt &= " BMC_HEMOGLOBINURIA ,BMC_OLIGURIAANURIA "
            sqlTxt &= "    FROM BLOODCOMPTRANSFMONITOR , BLOODCOMPONENT   WHERE   "
            sqlTxt &= "  BLOODCOMPONENT.BC_CODE(+) = BLOODCOMPTRANSFMONITOR.BC_CODE"
            sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.PT_NO=? AND BLOODCOMPTRANSFMONITOR.IP_NO=?"
            ' _Filter is appended as-is after the IP_NO condition. It must be empty or begin with
            ' AND, and must contain no ? markers, because only the two bound values are supplied.
            sqlTxt &= _Filter
            sqlTxt &= "  ORDER BY BLOODCOMPTRANSFMONITOR.BMN_SLNO "

            Com.CommandText = sqlTxt
            SetParameters(Com, _ptno, _ipno)
            Dr = Com.ExecuteReader()
            Using Dr
                dt.Load(Dr)
            End Using
            Return dt

        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            Com.Dispose()
            Con.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns one row per vital reading, joined to its header, its component and two BloodGroup
    ''' rows. A is the bag group and is an inner join, so a header whose BMC_BAGBGCODE has no group
    ''' is dropped. B is BG_CODE and is an outer join. A header with no vitals still appears once,
    ''' with null vital columns.
    ''' </summary>
    Public Function LoadBloodTransfusionDetails(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal slno As String = "", Optional ByVal _bagno As String = "") As DataTable
        Dim obj As New AppSettings
        Dim Con As New OleDbConnection
        Dim Com As New OleDbCommand
        Dim Dr As OleDbDataReader
        Dim sqlTxt As String = ""
        Dim dt As New DataTable
        Try
            Con.ConnectionString = obj.GetConnectionString()
            Con.Open()
            Com.Connection = Con
            ' Starts with the two mandatory values, and each optional filter appends its value as
            ' it adds its marker, keeping the list in step with the SQL.
            Dim params As New List(Of Object) From {PtNo, IpNo}
            sqlTxt = " SELECT   BLOODCOMPTRANSFMONITOR.BMN_SLNO ,BLOODCOMPONENT.BCC_COMPONENTNAME BCC_COMPONENTNAME,BLOODCOMPONENT.BC_CODE, TO_CHAR(BLOODCOMPTRANSFMONITOR.BMD_EDDATE ,'dd/MM/yyyy hh12:mi:ss am') BMD_EDDATE, BMC_CONTRANTAKEN , BMC_BAGNO , to_char(BMD_BAGDATEOFCOLLECTION,'dd/MM/yyyy') BMD_BAGDATEOFCOLLECTION,"
            sqlTxt &= " to_char(BMD_BAGDATEOFEXPIRY ,'dd/MM/yyyy') BMD_BAGDATEOFEXPIRY ,BMC_FOLLOWINSTRUCT ,  "
            sqlTxt &= " BMC_CHILLS ,BMC_FEVER,BMC_URTICARIA,BMC_PAINATTRANSFUSION ,BMC_DYSPNOEA,BMC_HYPOTENSION,BMC_SHOCK ,  "
            sqlTxt &= " BMC_HEMOGLOBINURIA ,BMC_OLIGURIAANURIA,BLOODCOMPTRANSFMONITORVITAL.BMN_CNT,BMD_TIME,BMN_PULSE,BMN_BP,BMN_TEMP,BMN_RESP, A.BGC_ALIAS BAGBLDGRP,A.BG_CODE BAGBGCODE,B.BGC_ALIAS BLODGRUP,B.BG_CODE BGCODE"
            sqlTxt &= " FROM BLOODCOMPTRANSFMONITOR , BLOODCOMPTRANSFMONITORVITAL,BLOODCOMPONENT,BloodGroup A,BloodGroup B WHERE  BLOODCOMPTRANSFMONITOR.BMN_SLNO= BLOODCOMPTRANSFMONITORVITAL.BMN_SLNO(+)   "
            sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.BC_CODE= BLOODCOMPONENT.BC_CODE(+) "
            sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.BMC_BAGBGCODE = A.BG_CODE "
            sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.BG_CODE = B.BG_CODE (+)"
            sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.PT_NO=? AND  BLOODCOMPTRANSFMONITOR.IP_NO=? "
            ' The bag number takes precedence over the serial when both are given. With neither,
            ' only headers whose BMD_EDDATE equals the latest for that patient and admission are
            ' returned, meaning the most recently saved or edited record; all tied records are
            ' returned if timestamps match.
            If _bagno <> "" Then
                sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.BMC_BAGNO=?"
                params.Add(_bagno)
            ElseIf slno <> "" Then
                sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.BMN_SLNO=?"
                params.Add(slno)
            Else
                sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.BMD_EDDATE IN(SELECT MAX(M.BMD_EDDATE) FROM BLOODCOMPTRANSFMONITOR M WHERE M.PT_NO = BLOODCOMPTRANSFMONITOR.PT_NO AND M.IP_NO = BLOODCOMPTRANSFMONITOR.IP_NO)"
            End If
            sqlTxt &= "  ORDER BY BLOODCOMPTRANSFMONITOR.BMN_SLNO "

            Com.CommandText = sqlTxt
            SetParameters(Com, params.ToArray())
            Dr = Com.ExecuteReader()
            Using Dr
                dt.Load(Dr)
            End Using
            Return dt

        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            Com.Dispose()
            Con.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Print version of the details query that adds the doctor name. The DOCTOR join is inner, so a
    ''' record whose DO_CODE has no doctor row returns nothing. Here A is the patient group (outer
    ''' join) and B is the bag group (inner join). It filters by bag number, or otherwise by the
    ''' latest BMD_EDDATE as in the details load.
    ''' </summary>
    Public Function LoadBloodTMdetailsForPrint(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal _bagno As String = "") As DataTable
        Dim obj As New AppSettings
        Dim Con As New OleDbConnection
        Dim Com As New OleDbCommand
        Dim Dr As OleDbDataReader
        Dim sqlTxt As String = ""
        Dim dt As New DataTable
        Try
            Con.ConnectionString = obj.GetConnectionString()
            Con.Open()
            Com.Connection = Con
            Dim params As New List(Of Object) From {PtNo, IpNo}
            sqlTxt = " SELECT   BLOODCOMPTRANSFMONITOR.BMN_SLNO,BLOODCOMPTRANSFMONITORVITAL.BMN_CNT,BLOODCOMPONENT.BCC_COMPONENTNAME BCC_COMPONENTNAME, TO_CHAR(BLOODCOMPTRANSFMONITOR.BMD_EDDATE ,'dd/mm/yyyy') BMD_EDDATE, BMC_CONTRANTAKEN , BMC_BAGNO , to_char(BMD_BAGDATEOFCOLLECTION,'dd/MM/yyyy') BMD_BAGDATEOFCOLLECTION,"
            sqlTxt &= "  A.BGC_ALIAS  BLDGROUPNAME,B.BGC_ALIAS BAGBLDGROUP , BLOODCOMPTRANSFMONITOR.BMC_BAGBGCODE, "
            sqlTxt &= " to_char(BMD_BAGDATEOFEXPIRY ,'dd/MM/yyyy') BMD_BAGDATEOFEXPIRY ,BMC_FOLLOWINSTRUCT ,  "
            sqlTxt &= " BMC_CHILLS ,BMC_FEVER,BMC_URTICARIA,BMC_PAINATTRANSFUSION ,BMC_DYSPNOEA,BMC_HYPOTENSION,BMC_SHOCK ,  "
            sqlTxt &= " BMC_HEMOGLOBINURIA ,BMC_OLIGURIAANURIA,BMD_TIME,BMN_PULSE,BMN_BP,BMN_TEMP,BMN_RESP,DOCTOR.DOC_NAME "
            sqlTxt &= " FROM BLOODCOMPTRANSFMONITOR,BLOODCOMPTRANSFMONITORVITAL,BLOODGROUP A,BLOODGROUP B,BLOODCOMPONENT,DOCTOR  WHERE  BLOODCOMPTRANSFMONITOR.BMN_SLNO= BLOODCOMPTRANSFMONITORVITAL.BMN_SLNO(+)   "
            sqlTxt &= " AND A.BG_CODE(+)=BLOODCOMPTRANSFMONITOR.BG_CODE AND B.BG_CODE= BLOODCOMPTRANSFMONITOR.BMC_BAGBGCODE "
            sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.BC_CODE= BLOODCOMPONENT.BC_CODE(+) "
            sqlTxt &= " AND DOCTOR.DO_CODE=BLOODCOMPTRANSFMONITOR.DO_CODE "
            sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.PT_NO=? AND  BLOODCOMPTRANSFMONITOR.IP_NO=? "
            If _bagno <> "" Then
                sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.BMC_BAGNO=?"
                params.Add(_bagno)
            Else
                sqlTxt &= " AND BLOODCOMPTRANSFMONITOR.BMD_EDDATE IN(SELECT MAX(M.BMD_EDDATE) FROM BLOODCOMPTRANSFMONITOR M WHERE M.PT_NO = BLOODCOMPTRANSFMONITOR.PT_NO AND M.IP_NO = BLOODCOMPTRANSFMONITOR.IP_NO)"
            End If
            sqlTxt &= " ORDER BY BLOODCOMPTRANSFMONITOR.BMN_SLNO "

            Com.CommandText = sqlTxt
            SetParameters(Com, params.ToArray())
            Dr = Com.ExecuteReader()
            Using Dr
                dt.Load(Dr)

            End Using
            Return dt

        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            Com.Dispose()
            Con.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns the serial and bag number of each header for this patient, admission and bag,
    ''' ordered by serial. An empty table means no monitoring record exists for that bag; Nothing
    ''' means the query failed.
    ''' </summary>
    Public Function CheckBloodTransfusion(ByVal _BagNo As String, ByVal _ptno As String, ByVal _ipno As String) As DataTable

        Dim obj As New AppSettings
        Dim Con As New OleDbConnection
        Dim Com As New OleDbCommand
        Dim Dr As OleDbDataReader
        Dim sqlTxt As String = ""
        Dim dt As New DataTable
        Try
            Con.ConnectionString = obj.GetConnectionString()
            Con.Open()
            Com.Connection = Con
            sqlTxt = "SELECT BLOODCOMPTRANSFMONITOR.BMN_SLNO,BMC_BAGNO FROM BLOODCOMPTRANSFMONITOR Where "
            sqlTxt &= " BLOODCOMPTRANSFMONITOR.PT_NO=? AND BLOODCOMPTRANSFMONITOR.IP_NO=?"
            sqlTxt &= " AND  BLOODCOMPTRANSFMONITOR.BMC_BAGNO=?"
            sqlTxt &= "  ORDER BY BLOODCOMPTRANSFMONITOR.BMN_SLNO "

            Com.CommandText = sqlTxt
            SetParameters(Com, _ptno, _ipno, _BagNo)
            Dr = Com.ExecuteReader()
            Using Dr
                dt.Load(Dr)
            End Using
            Return dt

        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            Com.Dispose()
            Con.Dispose()

        End Try
    End Function

End Class
