' Reads and writes inpatient surgery requests and their lookup lists in an Oracle database over
' OleDb. Each public method opens its own connection from AppSettings, builds SQL with positional
' ? placeholders, and disposes the command and connection in Finally. The Get methods load a
' reader into a DataTable for search pickers and for the request grid; on any exception they log
' through AppSettings.SaveTextToFile and return Nothing instead of throwing. SaveSurgeryRequest
' inserts or updates a batch of requests in one transaction, DeleteSurgeryRequest marks a request
' cancelled, and SaveFavourite rewrites DRSURGERY rows, which GetSurgeryNameByType reads back as
' its Favourite flag. The status codes written here ('R' on insert, 'C' on cancel) are among those
' GetMasterData decodes to text.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Public Class IPSurgeryRequestDAL

    ''' <summary>
    ''' Date helper used only by SaveSurgeryRequest. It formats SurDate into the text that the
    ''' INSERT and UPDATE parse with TO_DATE.
    ''' </summary>
    Dim _genFun As ClassDbFunctions

    Public Sub New()
        _genFun = New ClassDbFunctions
    End Sub

    ''' <summary>
    ''' OleDb binds ? placeholders by position, not by name, so every caller must add parameters in
    ''' exactly the order the ? marks appear in the final SQL text. Nothing is sent as DBNull; any
    ''' other value is passed as given, with its type inferred by AddWithValue.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As System.Data.OleDb.OleDbCommand, ByVal value As Object)
        cmd.Parameters.AddWithValue("?", If(value, DBNull.Value))
    End Sub

    ''' <summary>
    ''' Lists active surgery types whose code or description contains SearchVal, sorted by
    ''' description, and binds the same value once for each LIKE. On failure it logs and returns
    ''' Nothing, so callers must tell that apart from an empty table.
    ''' </summary>
    Public Function GetSurgeryType(Optional ByVal SearchVal As String = "") As DataTable
        Dim apset As New AppSettings
        Dim dt As New DataTable

        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection

        Dim strSelectCmd As String = ""

        Try
            conn.ConnectionString = apset.GetConnectionString

            conn.Open()
            cmd.Connection = conn

            strSelectCmd = "SELECT  SURTYPE.ST_CODE, SURTYPE.STC_DESC "
            strSelectCmd += "  FROM  SURTYPE "
            ' '%' || ? || '%' wraps the bound value in wildcards on the server, so the search is a
            ' substring match and the value itself is never spliced into the SQL.
            strSelectCmd += "  WHERE SURTYPE.STC_STATUS='Y' AND (SURTYPE.ST_CODE LIKE '%' || ? || '%' OR SURTYPE.STC_DESC LIKE '%' || ? || '%')"
            AddParameter(cmd, SearchVal)
            AddParameter(cmd, SearchVal)
            strSelectCmd += "  ORDER BY  SURTYPE.STC_DESC ASC "

            cmd.CommandText = strSelectCmd

            Using rdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using

            Return dt

        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request, so this method expects to run
            ' during a web request.
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists active surgeries of one hospital (MhCode) that match SearchVal on e-claim code,
    ''' description or alias. The Favourite column is 'Y' when docode has a DRSURGERY row for the
    ''' surgery. Parameters are added as each fragment is appended, so their order tracks the
    ''' placeholders: optional SurType, docode, MhCode, then SearchVal three times.
    ''' </summary>
    Public Function GetSurgeryNameByType(Optional ByVal SurType As String = "", Optional ByVal SearchVal As String = "", Optional ByVal MhCode As String = "", Optional ByVal bFavourite As Boolean = False, Optional ByVal docode As String = "") As DataTable
        Dim apset As New AppSettings
        Dim dt As New DataTable

        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection

        Dim strSelectCmd As String = ""

        Try
            conn.ConnectionString = apset.GetConnectionString

            conn.Open()
            cmd.Connection = conn

            strSelectCmd = "SELECT ROW_NUMBER() OVER (ORDER BY VW_SURMAST.SRC_DESC) SLNO, VW_SURMAST.SR_CODE, VW_SURMAST.SRC_DESC,nvl(VW_SURMAST.SRN_HOURS,0) SRN_HOURS,"
            ' decode turns the outer-joined DRSURGERY.DO_CODE into 'N' when no favourite row
            ' matched and 'Y' otherwise.
            strSelectCmd += " VW_SURMAST.SRC_ECLAIMCODE,VW_SURMAST.SRC_ALIAS,ST_CODE,decode(DRSURGERY.DO_CODE,null,'N','Y') Favourite  "
            strSelectCmd += "  FROM VW_SURMAST,DRSURGERY  "
            strSelectCmd += " WHERE "
            ' (+) is Oracle's outer-join marker, so surgeries with no DRSURGERY row are still
            ' returned.
            strSelectCmd += " VW_SURMAST.SR_CODE=DRSURGERY.SR_CODE(+) AND "
            ' An empty SurType adds neither the type filter nor its parameter, which shifts every
            ' later placeholder by one. Keep this block first among the parameterised conditions.
            If SurType <> "" Then
                strSelectCmd += "  VW_SURMAST.ST_CODE=? AND "
                AddParameter(cmd, SurType)
            End If
            ' With bFavourite, the doctor condition drops (+), so it filters the joined rows and
            ' only that doctor's favourites remain. Otherwise the (+) keeps the condition inside
            ' the outer join, and every surgery is returned with a per-doctor flag. For example,
            ' if docode 'D1' has favourites on surgeries 10 and 20, True returns only those two,
            ' while False returns all matches with Favourite 'Y' on 10 and 20.
            If bFavourite = True Then
                strSelectCmd += "  DRSURGERY.DO_CODE=? AND "
            Else
                strSelectCmd += "  DRSURGERY.DO_CODE(+)=? AND "
            End If
            AddParameter(cmd, docode)

            strSelectCmd += " VW_SURMAST.SRC_STATUS='Y' AND "
            strSelectCmd += " VW_SURMAST.SRC_MHCODE = ? "
            AddParameter(cmd, MhCode)
            strSelectCmd += "AND (VW_SURMAST.SRC_ECLAIMCODE LIKE '%' || ? || '%' OR VW_SURMAST.SRC_DESC LIKE '%' || ? || '%' OR VW_SURMAST.SRC_ALIAS LIKE '%' || ? || '%')"
            AddParameter(cmd, SearchVal)
            AddParameter(cmd, SearchVal)
            AddParameter(cmd, SearchVal)

            strSelectCmd += "  ORDER BY  VW_SURMAST.SRC_DESC ASC "
            ' When no doctor is given, the ordered query is wrapped so that ROWNUM is applied
            ' after sorting, which returns the first 50 rows by description. With a doctor, the
            ' full list is returned.
            If docode = "" Then strSelectCmd = "SELECT * FROM (" & strSelectCmd & ") WHERE ROWNUM <= 50"

            cmd.CommandText = strSelectCmd

            Using rdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using

            Return dt

        Catch ex As Exception
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists doctors whose code or name matches SearchVal, optionally limited by speciality type.
    ''' 'S' takes specialities 'S' and 'G', 'A' takes 'A', and any other DoctType adds no speciality
    ''' filter. The hospital's HOC_CENTRALHOSPITAL flag decides which tables are queried.
    ''' </summary>
    Public Function GetDoctorsList(ByVal DoctType As String, Optional ByVal SearchVal As String = "", Optional ByVal MhCode As String = "") As DataTable
        Dim apset As New AppSettings
        Dim dt As New DataTable

        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection

        Dim strSelectCmd As String = ""

        Try


            conn.ConnectionString = apset.GetConnectionString

            conn.Open()
            cmd.Connection = conn

            ' ExecuteScalar takes the first column of the first row. No parameters are bound yet,
            ' so the same command can be reused for the main query below.
            strSelectCmd = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = strSelectCmd
            Dim retVal As Object = Convert.ToString(cmd.ExecuteScalar)
            ' When the flag is 'Y', doctors are limited to those linked to MhCode in DOCTOR_MULTI,
            ' and their active status is read from that link, so a doctor can be active in one
            ' hospital and not in another. Otherwise only DOCTOR and SPECIALITY are used, with no
            ' hospital filter, and MhCode is ignored.
            If retVal = "Y" Then
                strSelectCmd = "SELECT  DOCTOR.DO_CODE, DOC_NAME,SPC_TYPE  "
                strSelectCmd += "  FROM  DOCTOR,SPECIALITY,DOCTOR_MULTI  "
                strSelectCmd += "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                strSelectCmd += "          AND DOCTOR.DO_CODE=DOCTOR_MULTI.DO_CODE "
                strSelectCmd += "          AND DOCTOR_MULTI.MH_CODE=? "
                AddParameter(cmd, MhCode)
                Select Case DoctType
                    Case "S"
                        strSelectCmd += "  AND SPECIALITY.SPC_TYPE IN('S','G') "
                    Case "A"
                        ' DoctType is inlined here, and in this Case branch it has already matched
                        ' "A".
                        strSelectCmd += "  AND SPECIALITY.SPC_TYPE='" & DoctType & "' "
                End Select
                strSelectCmd += "          AND  DOCTOR_MULTI.DOC_STATUS='Y' "
                strSelectCmd += "          AND (DOCTOR.DO_CODE LIKE '%' || ? || '%' OR DOC_NAME LIKE '%' || ? || '%')"
                AddParameter(cmd, SearchVal)
                AddParameter(cmd, SearchVal)
                strSelectCmd += "  ORDER BY  DOC_NAME ASC "
            Else
                strSelectCmd = "SELECT  DO_CODE, DOC_NAME,SPC_TYPE  "
                strSelectCmd += "  FROM  DOCTOR,SPECIALITY  "
                strSelectCmd += "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                Select Case DoctType
                    Case "S"
                        strSelectCmd += "  AND SPECIALITY.SPC_TYPE IN('S','G') "
                    Case "A"
                        strSelectCmd += "  AND SPECIALITY.SPC_TYPE='" & DoctType & "' "
                End Select
                strSelectCmd += "  AND  DOC_STATUS='Y' "
                strSelectCmd += " AND (DO_CODE LIKE '%' || ? || '%' OR DOC_NAME LIKE '%' || ? || '%')"
                AddParameter(cmd, SearchVal)
                AddParameter(cmd, SearchVal)
                strSelectCmd += "  ORDER BY  DOC_NAME ASC "
            End If

            cmd.CommandText = strSelectCmd

            Using rdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using

            Return dt

        Catch ex As Exception
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active anaesthesia types, with ANC_ANESTHETIST_REQD defaulting to 'N' when null. Both
    ''' the columns and SearchVal are upper-cased, so the substring match ignores case.
    ''' </summary>
    Public Function GetAnaesType(Optional ByVal SearchVal As String = "") As DataTable
        Dim apset As New AppSettings
        Dim dt As New DataTable

        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim strSelectCmd As String = ""

        Try

            conn.ConnectionString = apset.GetConnectionString

            conn.Open()
            cmd.Connection = conn

            strSelectCmd = "SELECT  ANESTYPE.AN_CODE, ANESTYPE.ANC_DESC,nvl(ANC_ANESTHETIST_REQD,'N') ANC_ANESTHETIST_REQD "
            strSelectCmd += "  FROM  ANESTYPE "
            strSelectCmd += "  WHERE ANESTYPE.ANC_STATUS='Y' AND (UPPER(ANESTYPE.AN_CODE) LIKE '%' || ? || '%' OR UPPER(ANESTYPE.ANC_DESC) LIKE '%' || ? || '%')"
            AddParameter(cmd, SearchVal.ToUpper)
            AddParameter(cmd, SearchVal.ToUpper)
            strSelectCmd += "  ORDER BY  ANESTYPE.ANC_DESC ASC "

            cmd.CommandText = strSelectCmd

            Using rdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using

            Return dt

        Catch ex As Exception
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a batch of surgery requests in one transaction. A row with an empty ReqNo is inserted
    ''' as a new request after patient checks; any other row updates the request whose SR_SLNO
    ''' equals ReqNo. With no As clause the result is an Object: True after commit, False after a
    ''' logged failure and rollback, or a status description string when a patient already has a
    ''' status code.
    ''' </summary>
    Public Function SaveSurgeryRequest(ByVal SurgeryRequestList As List(Of IPSurgeryRequestDto))
        Dim apset As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim trans As OleDb.OleDbTransaction

        Dim strSelectCmd As String = ""
        Dim PatStatus As String = ""
        Dim ReqNo As String = ""
        Dim iRowCnt As Integer = 0

        Try

            conn.ConnectionString = apset.GetConnectionString

            conn.Open()
            cmd.Connection = conn
            trans = conn.BeginTransaction()
            cmd.Transaction = trans

            ' The batch-level number uses the hospital code of the first distinct entry. An empty
            ' list has no first element, so the call drops into the Catch and returns False.
            Dim sHoCode As String = SurgeryRequestList.Select(Function(x) x.MultiHospitalCode).Distinct()(0).ToString
            ' YRSLNO is fetched once, with the server's current year inlined into the SQL. The
            ' same value is written to SR_SLNOUQ on every row this call inserts.
            strSelectCmd = "SELECT GEN_SUR_REQ_SLNO(" & Date.Now.Year & ",?) FROM DUAL"
            AddParameter(cmd, sHoCode)
            cmd.CommandText = strSelectCmd
            Dim YRSLNO As Object
            YRSLNO = cmd.ExecuteScalar
            ' The command is reused for every statement, so parameters are cleared after each
            ' execution. Leftover parameters would shift the positional bindings of the next
            ' statement.
            cmd.Parameters.Clear()

            For Each tmpRow As IPSurgeryRequestDto In SurgeryRequestList
                Dim tmpSursRow As IPSurgeryRequestDto = tmpRow
                ' One list may mix inserts and updates; ReqNo decides the path for each row.
                If tmpSursRow.ReqNo = "" Then


                    strSelectCmd = "SELECT FIND_PATIENTSTATUS(?) FROM DUAL"
                    AddParameter(cmd, tmpSursRow.PatientNo)
                    cmd.CommandText = strSelectCmd
                    ' A single space from FIND_PATIENTSTATUS counts as no status and lets the
                    ' insert proceed. Any other value is mapped to a description further down.
                    PatStatus = cmd.ExecuteScalar.ToString
                    cmd.Parameters.Clear()

                    If PatStatus = " " Then
                        strSelectCmd = "SELECT VALD_PTNO(?) FROM DUAL"
                        AddParameter(cmd, tmpSursRow.PatientNo)
                        cmd.CommandText = strSelectCmd
                        Dim retVal As String = cmd.ExecuteScalar.ToString
                        cmd.Parameters.Clear()
                        ' If VALD_PTNO returns a single space, the row is skipped without error
                        ' and the loop moves on.
                        If retVal <> " " Then

                            strSelectCmd = "SELECT FIND_IPNO(?,?) FROM DUAL"
                            AddParameter(cmd, tmpSursRow.PatientNo)
                            AddParameter(cmd, tmpSursRow.MultiHospitalCode)
                            cmd.CommandText = strSelectCmd
                            Dim VisNo As String = cmd.ExecuteScalar.ToString
                            cmd.Parameters.Clear()
                            ' A single-space result from FIND_IPNO also skips the row. VisNo is
                            ' only checked here; IP_NO is taken from the row's IpNo.
                            If VisNo <> " " Then

                                Dim iSurDoctor As Integer = 0
                                Dim iAnaesDoctor As Integer = 0
                                Dim strSurDoctor As String = ""
                                Dim strAnaesDoctor As String = ""
                                ' Builds the VALUES placeholders for the five SRC_DOCODE columns:
                                ' one ? per surgeon code, then '' literals up to five. For
                                ' example, two surgeons give "?,?,'','','',", and the trailing
                                ' comma joins the next fragment.
                                For Each isurDoc As String In tmpSursRow.SurDoctorCode
                                    strSurDoctor += "?,"
                                    iSurDoctor += 1
                                Next
                                If iSurDoctor < 5 Then
                                    While iSurDoctor < 5
                                        strSurDoctor += "'',"
                                        iSurDoctor += 1
                                    End While
                                End If

                                ' Applies the same padding to the two ANC_DOCODE columns, so one
                                ' anaesthetist gives "?,'',".
                                For Each isurDoc In tmpSursRow.AnaesDoctorCode
                                    strAnaesDoctor += "?,"
                                    iAnaesDoctor += 1
                                Next
                                If iAnaesDoctor < 2 Then
                                    While iAnaesDoctor < 2
                                        strAnaesDoctor += "'',"
                                        iAnaesDoctor += 1
                                    End While
                                End If

                                Dim sYear As Integer = Date.Now.Year
                                ' A fresh GEN_SUR_REQ_SLNO value for this row's own hospital
                                ' becomes SR_SLNO. ReqNo keeps the last value generated.
                                strSelectCmd = "SELECT GEN_SUR_REQ_SLNO(" & sYear & ",?) FROM DUAL"
                                AddParameter(cmd, tmpSursRow.MultiHospitalCode)
                                cmd.CommandText = strSelectCmd
                                ReqNo = cmd.ExecuteScalar.ToString
                                cmd.Parameters.Clear()


                                ' The 24 columns line up with the VALUES list. RQ_DATE takes
                                ' SYSDATE, EDDATE is '', and RQ_STATUS starts as 'R', which
                                ' GetMasterData shows as Requested.
                                strSelectCmd = "INSERT INTO  PATSURREQMAST("
                                strSelectCmd += "   SR_CODE,RQ_SURDATE,RQ_DOCODE,SRC_PRIORITY,AN_CODE,IP_NO,"
                                strSelectCmd += "   OU_CODE,SR_SLNO,RQ_DATE,US_CODE,SRC_TYPE,SRC_DOCODE1,SRC_DOCODE2,"
                                strSelectCmd += "   SRC_DOCODE3,SRC_DOCODE4,SRC_DOCODE5,ANC_DOCODE1,ANC_DOCODE2,EDDATE,RQ_STATUS,SRC_REMARKS,MH_CODE,SR_SLNOUQ,PT_NO) "
                                ' The date is sent as text and parsed by TO_DATE, so the .NET
                                ' format given to GetDateString must keep matching this Oracle
                                ' mask.
                                strSelectCmd += "   VALUES (?,To_DATE(?,'dd/MM/yyyy HH12:MI:SS AM'),?,?,"
                                strSelectCmd += "   ?,?,?,?,SYSDATE,?,"
                                strSelectCmd += "   ?," & strSurDoctor
                                strSelectCmd += "    " & strAnaesDoctor
                                strSelectCmd += "    '','R',?,?,?,?)"
                                cmd.CommandText = strSelectCmd
                                ' Binding order must mirror the placeholders above: the ten scalar
                                ' values through SurTypeCode, then surgeon codes, then
                                ' anaesthetist codes, then remarks, hospital, YRSLNO and patient
                                ' number. The code lists are iterated in the same order used to
                                ' build the ? markers, so each code lands in its numbered column.
                                AddParameter(cmd, tmpSursRow.SurgeryCode)
                                AddParameter(cmd, _genFun.GetDateString(tmpSursRow.SurDate, "dd/MM/yyyy hh:mm:ss tt"))
                                AddParameter(cmd, tmpSursRow.ReqDocCode)
                                AddParameter(cmd, tmpSursRow.SurPriority)
                                AddParameter(cmd, tmpSursRow.AnsTypeCode)
                                AddParameter(cmd, tmpSursRow.IpNo)
                                AddParameter(cmd, tmpSursRow.OuCode)
                                AddParameter(cmd, ReqNo)
                                AddParameter(cmd, tmpSursRow.UserCode)
                                AddParameter(cmd, tmpSursRow.SurTypeCode)
                                For Each isurDoc As String In tmpSursRow.SurDoctorCode
                                    AddParameter(cmd, isurDoc)
                                Next
                                For Each isurDoc As String In tmpSursRow.AnaesDoctorCode
                                    AddParameter(cmd, isurDoc)
                                Next
                                ' Remarks are added as an explicitly VarChar-typed parameter
                                ' instead of through AddParameter. Position still matters, so this
                                ' parameter must stay between the doctor codes and the hospital
                                ' code.
                                Dim paraM As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)
                                paraM.Value = tmpSursRow.Remarks
                                cmd.Parameters.Add(paraM)
                                AddParameter(cmd, tmpSursRow.MultiHospitalCode)
                                AddParameter(cmd, YRSLNO)
                                AddParameter(cmd, tmpSursRow.PatientNo)

                                iRowCnt = cmd.ExecuteNonQuery
                                cmd.Parameters.Clear()
                            End If
                        End If
                    Else
                        ' A known status code returns its description before the commit and ends
                        ' the whole call, so later rows in the list are not processed. A code not
                        ' listed matches no Case, so nothing is saved for this row and the loop
                        ' continues.
                        Select Case PatStatus
                            Case "R"
                                Return "Recovered"
                            Case "E"
                                Return "Expired"
                            Case "Q"
                                Return "Discharge on Request"
                            Case "U"
                                Return "Unchanged"
                            Case "D"
                                Return "Diagnosis Only"
                            Case "A"
                                Return "Absconded"
                            Case "T"
                                Return "Autopsy"
                            Case "H"
                                Return "Transfered To Other Hospital"
                            Case "O"
                                Return "Others"
                        End Select

                    End If

                Else
                    Dim tmpSurRow As IPSurgeryRequestDto = tmpRow
                    Dim iSurDoctor As Integer = 0
                    Dim iAnaesDoctor As Integer = 0
                    Dim strSurDoctor As String = ""
                    Dim strAnaesDoctor As String = ""
                    ' In the update path, parameters are added while the SET text is built, so
                    ' surgeon codes are bound first. One surgeon yields
                    ' "SRC_DOCODE1=?,SRC_DOCODE2='',SRC_DOCODE3='',SRC_DOCODE4='',SRC_DOCODE5='',",
                    ' which clears the unused slots.
                    For Each isurDoc As String In tmpSurRow.SurDoctorCode

                        strSurDoctor += "SRC_DOCODE" & iSurDoctor + 1 & "=?,"
                        AddParameter(cmd, isurDoc)
                        iSurDoctor += 1
                    Next
                    If iSurDoctor < 5 Then
                        While iSurDoctor < 5
                            strSurDoctor += "SRC_DOCODE" & iSurDoctor + 1 & "='',"
                            iSurDoctor += 1
                        End While
                    End If

                    ' Anaesthetist slots follow the same pattern for ANC_DOCODE1 and ANC_DOCODE2.
                    For Each isurDoc In tmpSurRow.AnaesDoctorCode
                        strAnaesDoctor += "ANC_DOCODE" & iAnaesDoctor + 1 & "=?,"
                        AddParameter(cmd, isurDoc)
                        iAnaesDoctor += 1
                    Next
                    If iAnaesDoctor < 2 Then
                        While iAnaesDoctor < 2
                            strAnaesDoctor += "ANC_DOCODE" & iAnaesDoctor + 1 & "='',"
                            iAnaesDoctor += 1
                        End While
                    End If

                    ' Only the listed fields change. MH_CODE, PT_NO, RQ_DOCODE, RQ_STATUS,
                    ' SR_SLNOUQ, RQ_DATE and EDDATE are left as stored.
                    strSelectCmd = "UPDATE  PATSURREQMAST SET "
                    strSelectCmd += "" + strSurDoctor + ""
                    strSelectCmd += "" + strAnaesDoctor + ""
                    strSelectCmd += " RQ_SURDATE=To_DATE(?,'dd/MM/yyyy HH12:MI:SS AM'),SRC_PRIORITY=?,"
                    AddParameter(cmd, _genFun.GetDateString(tmpSurRow.SurDate, "dd/MM/yyyy hh:mm:ss tt"))
                    AddParameter(cmd, tmpSurRow.SurPriority)
                    strSelectCmd += " AN_CODE=?,IP_NO=?,OU_CODE=?,"
                    AddParameter(cmd, tmpSurRow.AnsTypeCode)
                    AddParameter(cmd, tmpSurRow.IpNo)
                    AddParameter(cmd, tmpSurRow.OuCode)
                    strSelectCmd += " US_CODE=?,SR_CODE=?,SRC_TYPE=?,SRC_REMARKS=? "
                    AddParameter(cmd, tmpSurRow.UserCode)
                    AddParameter(cmd, tmpSurRow.SurgeryCode)
                    AddParameter(cmd, tmpSurRow.SurTypeCode)
                    AddParameter(cmd, tmpSurRow.Remarks)
                    strSelectCmd += " WHERE SR_SLNO=?"
                    AddParameter(cmd, tmpSurRow.ReqNo)
                    cmd.CommandText = strSelectCmd
                    iRowCnt = cmd.ExecuteNonQuery
                    cmd.Parameters.Clear()

                End If
            Next
            ' The commit runs only after every row has been written, so a failure in any row rolls
            ' back all of them.
            trans.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            ' trans stays Nothing if opening the connection or beginning the transaction failed,
            ' hence the check before rolling back.
            If trans IsNot Nothing Then trans.Rollback()
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False


        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the surgery requests of one admission (IpNo) or, when IpNo is empty, of one patient
    ''' (Pt_no), including cancelled requests. Names for surgery type, surgery, requesting doctor,
    ''' anaesthesia type and each doctor slot come from scalar subqueries, so an unknown code gives
    ''' a null name rather than dropping the row.
    ''' </summary>
    Public Function GetMasterData(ByVal IpNo As String, Optional ByVal Pt_no As String = "") As DataTable
        Dim apset As New AppSettings
        Dim dt As New DataTable

        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim strSelectCmd As String = ""

        Try

            conn.ConnectionString = apset.GetConnectionString

            conn.Open()
            cmd.Connection = conn

            strSelectCmd = "SELECT ROW_NUMBER() OVER(ORDER BY SR_SLNO DESC) AS Slno, SRC_TYPE AS SurgeryTypeCode,(SELECT SURTYPE.STC_DESC FROM SURTYPE WHERE SURTYPE.ST_CODE=PATSURREQMAST.SRC_TYPE) AS SURGERYTYPE ,SR_CODE AS SurgeryCode, "
            strSelectCmd += "  (SELECT SURMAST.SRC_DESC FROM SURMAST WHERE SURMAST.SR_CODE=PATSURREQMAST.SR_CODE) AS SurgeryName , "
            ' Uses the same Oracle date mask as the TO_DATE calls in SaveSurgeryRequest.
            strSelectCmd += "  TO_CHAR(RQ_SURDATE,'dd/MM/yyyy HH12:MI:SS AM') AS SurgeryDate,RQ_DOCODE AS DoctorCode,(SELECT DOC_NAME FROM DOCTOR WHERE DO_CODE=PATSURREQMAST.RQ_DOCODE) AS DoctorName ,"
            strSelectCmd += "  SR_SLNO AS ReqNo,AN_CODE AS AnsTypeCode,(SELECT ANESTYPE.ANC_DESC FROM ANESTYPE WHERE ANESTYPE.AN_CODE=PATSURREQMAST.AN_CODE) AS AnsType, "
            ' Saved=1 and Removed=0 are constant columns on every returned row.
            strSelectCmd += "  SRC_PRIORITY AS Priority ,SRC_REMARKS AS Remarks,1 AS Saved,0 AS Removed,SRC_DOCODE1 AS SurgenCode1,(SELECT DOC_NAME FROM DOCTOR WHERE DO_CODE=PATSURREQMAST.SRC_DOCODE1) AS SurgenName1,SRC_DOCODE2 AS SurgenCode2,(SELECT DOC_NAME FROM DOCTOR WHERE DO_CODE=PATSURREQMAST.SRC_DOCODE2) AS SurgenName2 ,SRC_DOCODE3 AS SurgenCode3,(SELECT DOC_NAME FROM DOCTOR WHERE DO_CODE=PATSURREQMAST.SRC_DOCODE3) AS SurgenName3, "
            strSelectCmd += "  SRC_DOCODE4 AS SurgenCode4,(SELECT DOC_NAME FROM DOCTOR WHERE DO_CODE=PATSURREQMAST.SRC_DOCODE4) AS SurgenName4,SRC_DOCODE5 AS SurgenCode5,(SELECT DOC_NAME FROM DOCTOR WHERE DO_CODE=PATSURREQMAST.SRC_DOCODE5) AS SurgenName5,ANC_DOCODE1 AS AnsDocCode1,(SELECT DOC_NAME FROM DOCTOR WHERE DO_CODE=PATSURREQMAST.ANC_DOCODE1) AS AnsDocName1,ANC_DOCODE2 AS AnsDocCode2,(SELECT DOC_NAME FROM DOCTOR WHERE DO_CODE=PATSURREQMAST.ANC_DOCODE2) AS AnsDocName2,"
            ' Status codes other than the five listed decode to null.
            strSelectCmd += "  RQ_STATUS,DECODE(RQ_STATUS,'R','Requested','S','Scheduled','P','Completed','A','Acknowledged','C','Cancelled') AS Requeststatus"
            strSelectCmd += "  FROM PATSURREQMAST WHERE "
            If IpNo <> "" Then
                strSelectCmd += "IP_NO=? "
                AddParameter(cmd, IpNo)
            Else
                strSelectCmd += "PT_NO=? "
                AddParameter(cmd, Pt_no)
            End If

            cmd.CommandText = strSelectCmd
            Using rdr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using

            Return dt

        Catch ex As Exception
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Cancels rather than deletes: the row stays, and RQ_STATUS becomes 'C', which GetMasterData
    ''' shows as Cancelled. The affected row count is not checked, so an unknown ReqNo still returns
    ''' True.
    ''' </summary>
    Public Function DeleteSurgeryRequest(ByVal ReqNo As String) As Boolean
        Dim apset As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim trans As OleDb.OleDbTransaction
        Dim strSelectCmd As String = ""

        Try


            conn.ConnectionString = apset.GetConnectionString

            conn.Open()
            cmd.Connection = conn
            trans = conn.BeginTransaction()
            cmd.Transaction = trans

            strSelectCmd = "UPDATE PATSURREQMAST SET RQ_STATUS='C' WHERE SR_SLNO=?"
            AddParameter(cmd, ReqNo)
            cmd.CommandText = strSelectCmd
            cmd.ExecuteNonQuery()


            trans.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False


        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Applies favourite flags for doctor and surgery pairs in one transaction. Each pair's row is
    ''' deleted first and re-inserted only when Favourite is set, so clearing the flag removes the
    ''' row and setting it twice still leaves one row. Unlike the other methods here, a failure is
    ''' logged, rolled back and rethrown wrapped in a new exception.
    ''' </summary>
    Public Function SaveFavourite(ByVal _SurgeryFavouriteList As List(Of SurgeryFavourite)) As Boolean
        Dim apset As New AppSettings
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim trans As OleDb.OleDbTransaction
        Dim strSelectCmd As String = ""

        Try
            conn.ConnectionString = apset.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            trans = conn.BeginTransaction()
            cmd.Transaction = trans
            For Each sSurgeryFavourite In _SurgeryFavouriteList
                Dim _SurgeryFavourite As SurgeryFavourite = sSurgeryFavourite


                strSelectCmd = "Delete from drsurgery where DO_CODE=? AND SR_CODE= ?"
                AddParameter(cmd, _SurgeryFavourite.DoCode)
                AddParameter(cmd, _SurgeryFavourite.srCode)
                cmd.CommandText = strSelectCmd
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                If _SurgeryFavourite.Favourite Then
                    strSelectCmd = " INSERT INTO drsurgery "
                    strSelectCmd += "( SR_CODE,DO_CODE,DSC_MHCODE,US_CODE,DSD_EDDATE)"
                    strSelectCmd += " VALUES(?,?"
                    AddParameter(cmd, _SurgeryFavourite.srCode)
                    AddParameter(cmd, _SurgeryFavourite.DoCode)
                    strSelectCmd += ",?,?,sysdate) "
                    AddParameter(cmd, _SurgeryFavourite.MhCode)
                    ' US_CODE is filled from the session value HoCode, so this method needs an
                    ' active web session.
                    AddParameter(cmd, System.Web.HttpContext.Current.Session("HoCode"))
                    cmd.CommandText = strSelectCmd
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()

                End If
            Next
            trans.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            apset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Surgery Favourite.", ex)

        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
