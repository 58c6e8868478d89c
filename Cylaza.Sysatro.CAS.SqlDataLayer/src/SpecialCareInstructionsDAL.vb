' Reads and writes special care instruction data in an Oracle-style database through OleDb,
' returning query results as DataTables and write results as Booleans. Each public method opens
' its own connection from AppSettings.GetConnectionString, runs positional "?" parameter commands,
' and disposes the command and connection in Finally. The three write methods loop over a DTO list
' inside one transaction per call, so a batch is committed whole or rolled back whole.
' InsertSpecialCareRequest and the unsaved-row path of UpdateSpecialCareRequest share the same
' serial-generation-then-insert sequence. Rows marked cancelled by UpdateSpecialCareRequest drop
' out of GetSpecialCareRequest's results.
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Public Class SpecialCareInstructionsDAL
    ''' <summary>
    ''' Returns active instructions (SCC_STATUS 'Y'), optionally narrowed by template, exact code
    ''' and description substring, or Nothing if any step throws. OleDb binds "?" markers by
    ''' position, not name, so parameters must be added in the same order their markers are
    ''' appended: template code, then code, then description. A Nothing templatecode counts as empty
    ''' because VB's "&lt;&gt;" treats Nothing and "" as equal.
    ''' </summary>
    Public Function GetDtSpecialCareItemList(Optional ByVal _SCCode As String = "", Optional ByVal _ScDesc As String = "", Optional ByVal templatecode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Datatable As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _Query As String = ""
        _Datatable = New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            cmd.Connection = _OleDbConnection
            _Query = " SELECT SPECIALCAREINSTRUCTION.SCN_CODE SCCode, "
            _Query &= "       SPECIALCAREINSTRUCTION.SCC_DESC SCDesc, "
            _Query &= "       SPECIALCAREINSTRUCTION.SCC_STATUS SCStat"
            _Query &= "  FROM SPECIALCAREINSTRUCTION"
            If templatecode <> "" Then
                _Query &= ",SPECIALCARETEMPLATEdetl"
            End If
            _Query &= "  WHERE SPECIALCAREINSTRUCTION.SCC_STATUS='Y' "
            If templatecode <> "" Then
                _Query = _Query & " AND SPECIALCAREINSTRUCTION.scn_code=SPECIALCARETEMPLATEdetl.scn_code and SPECIALCARETEMPLATEdetl.scc_code=? "
                cmd.Parameters.AddWithValue("TemplateCode", templatecode)
            End If
            If Not String.IsNullOrEmpty(_SCCode) Then
                _Query = _Query & " AND SPECIALCAREINSTRUCTION.SCN_CODE =? "
                cmd.Parameters.AddWithValue("SCCode", _SCCode)
            End If
            If Not String.IsNullOrEmpty(_ScDesc) Then
                ' "||" concatenates around the bound value, making this a contains-match. For
                ' example "care" matches "Wound care daily".
                _Query = _Query & " AND SPECIALCAREINSTRUCTION.SCC_DESC like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("SCDesc", _ScDesc)
            End If
            ' Only template lookups are ordered. DECODE(NVL(x,0),0,9999,x) maps a null or zero
            ' sort order to 9999, so for sort orders 2, null and 1 the rows come back as 1, 2,
            ' then the null one last.
            If templatecode <> "" Then
                _Query &= " order by   DECODE(NVL (SCN_SORTORDER, 0),0,9999,SCN_SORTORDER)"
            End If
            cmd.CommandText = _Query

            ' Load pulls every row into the DataTable before the reader is closed. The DataTable
            ' remains usable after Finally disposes the connection.
            Using _OleDbDataReader = cmd.ExecuteReader()
                _Datatable.Load(_OleDbDataReader)
            End Using
            Return _Datatable
        Catch ex As Exception
            ' The log entry reads HttpContext.Current.Request.RawUrl, so these methods expect to
            ' be called inside a web request.
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one SPECIALCAREDETL row per DTO in a single transaction and returns True only if
    ''' every row went in. Each DTO's SccSlNo is overwritten with the generated serial, so the
    ''' caller's objects carry the new keys afterwards. An empty list commits nothing and still
    ''' returns True.
    ''' </summary>
    Public Function InsertSpecialCareRequest(ByVal _SpclCareListDto As List(Of SpecialCareInstructionsDto)) As Boolean
        Dim sqlTrans As OleDb.OleDbTransaction
        Dim cmd As New OleDb.OleDbCommand
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim _Query As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            cmd.Connection = _OleDbConnection
            sqlTrans = _OleDbConnection.BeginTransaction()
            cmd.Transaction = sqlTrans
            ' The one command object is reused for two statements per DTO, which is why its
            ' parameters are cleared before each statement.
            For Each _Dto In _SpclCareListDto

                cmd.Parameters.Clear()
                ' The current year is concatenated into the SQL text, and only the hospital code
                ' is bound. The scalar runs on the open transaction because cmd.Transaction was
                ' set before the loop.
                Dim sccslno As String = "select  GEN_SPECIALCARE_SLNO (" & DateTime.Now.Year & ",?) from dual"
                cmd.CommandText = sccslno
                cmd.Parameters.AddWithValue("MhCode", If(_Dto.MultiHospitalCode, ""))
                Dim SlnoResult As Object = cmd.ExecuteScalar()
                ' A DBNull result falls back to the year followed by "000001". In 2024 that gives
                ' "2024000001". Right(...,4) leaves a four-digit year unchanged.
                If Not IsDBNull(SlnoResult) Then
                    _Dto.SccSlNo = CType(SlnoResult, String)
                Else
                    Dim _yr As Integer = Microsoft.VisualBasic.Right(Now.Date.Year, 4)
                    _Dto.SccSlNo = _yr & "000001"
                End If
                cmd.Parameters.Clear()
                _Query = " INSERT INTO SPECIALCAREDETL (SCC_SLNO, "
                _Query = _Query & "                             SCN_CODE, "
                _Query = _Query & "                             IP_NO, "
                _Query = _Query & "                             SCD_DATE, "
                _Query = _Query & "                             SCC_REMARKS, "
                _Query = _Query & "                             DO_CODE, "
                _Query = _Query & "                             US_CODE, "
                _Query = _Query & "                             SCD_EDDATE, "
                _Query = _Query & "                             MH_CODE) "
                _Query = _Query & "     VALUES (?, "
                _Query = _Query & "?, "
                _Query = _Query & "             ?, "
                ' SCD_DATE and SCD_EDDATE both take the database server's sysdate, not the client
                ' clock, so a new row starts with equal creation and edit times.
                _Query = _Query & "             sysdate, "
                _Query = _Query & "             ?, "
                _Query = _Query & "             ?, "
                _Query = _Query & "             ?, "
                _Query = _Query & "         sysdate, "
                _Query = _Query & "             ?) "

                cmd.CommandText = _Query
                ' Null DTO fields are sent as empty strings. The seven parameters follow the seven
                ' "?" markers in column order, skipping the two sysdate columns.
                cmd.Parameters.AddWithValue("SccSlNo", If(_Dto.SccSlNo, ""))
                cmd.Parameters.AddWithValue("ScnCode", If(_Dto.ScnCode, ""))
                cmd.Parameters.AddWithValue("IpNo", If(_Dto.IpNo, ""))
                cmd.Parameters.AddWithValue("SccRemark", If(_Dto.SccRemark, ""))
                cmd.Parameters.AddWithValue("DoCode", If(_Dto.DoCode, ""))
                cmd.Parameters.AddWithValue("UserCode", If(_Dto.UserCode, ""))
                cmd.Parameters.AddWithValue("MhCode", If(_Dto.MultiHospitalCode, ""))
                cmd.ExecuteNonQuery()
            Next
            ' Commit runs only after every DTO succeeds. Any exception jumps to Catch, where
            ' Rollback undoes all rows inserted so far in this call.
            sqlTrans.Commit()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves a mixed list in one transaction. Already-saved DTOs are either cancelled or edited in
    ''' place by SCC_SLNO, while unsaved DTOs get a new serial and are inserted exactly as
    ''' InsertSpecialCareRequest does. It returns False and rolls back the whole batch on any
    ''' failure.
    ''' </summary>
    Public Function UpdateSpecialCareRequest(ByVal _SpclCareListDto As List(Of SpecialCareInstructionsDto)) As Boolean
        Dim sqlTrans As OleDb.OleDbTransaction
        Dim cmd As New OleDb.OleDbCommand
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim _Query As String = ""
        Dim cancel As String
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            cmd.Connection = _OleDbConnection
            sqlTrans = _OleDbConnection.BeginTransaction()
            cmd.Transaction = sqlTrans
            For Each _Dto In _SpclCareListDto
                cmd.Parameters.Clear()
                ' The Cancel flag is only consulted for saved rows. An unsaved DTO with Cancel set
                ' is still inserted.
                If _Dto.IsSaved = True Then
                    If _Dto.Cancel = True Then
                        _Query = " UPDATE SPECIALCAREDETL "
                        ' Cancellation sets scc_cancel to 'C' and keeps the row.
                        ' GetSpecialCareRequest keeps only rows where nvl(SCC_CANCEL,'N') is 'N',
                        ' so cancelled rows no longer appear there.
                        _Query = _Query & "   SET scc_cancel ='C', "
                        _Query = _Query & "       SCD_EDDATE = sysdate "
                        _Query = _Query & "       WHERE SCC_SLNO=? "
                        cmd.Parameters.AddWithValue("SccSlNo", If(_Dto.SccSlNo, ""))
                    Else
                        ' An edit changes only the instruction code and remarks. IP_NO, DO_CODE,
                        ' US_CODE and MH_CODE keep their inserted values, and SCD_EDDATE is
                        ' refreshed to sysdate.
                        _Query = " UPDATE SPECIALCAREDETL "
                        _Query = _Query & "   SET SCN_CODE = ?, "
                        _Query = _Query & "       SCC_REMARKS =?, "
                        _Query = _Query & "       SCD_EDDATE = sysdate "
                        _Query = _Query & "       WHERE SCC_SLNO=? "
                        cmd.Parameters.AddWithValue("ScnCode", If(_Dto.ScnCode, ""))
                        cmd.Parameters.AddWithValue("SccRemark", If(_Dto.SccRemark, ""))
                        cmd.Parameters.AddWithValue("SccSlNo", If(_Dto.SccSlNo, ""))
                    End If
                Else
                    Dim sccslno As String = "select  GEN_SPECIALCARE_SLNO (" & DateTime.Now.Year & ",?) from dual"

                    cmd.CommandText = sccslno
                    cmd.Parameters.AddWithValue("MhCode", If(_Dto.MultiHospitalCode, ""))
                    Dim _slno As Object = cmd.ExecuteScalar()
                    If Not IsDBNull(_slno) Then
                        _Dto.SccSlNo = CType(_slno, String)
                    Else
                        Dim _yr As Integer = Microsoft.VisualBasic.Right(Now.Date.Year, 4)
                        _Dto.SccSlNo = _yr & "000001"
                    End If
                    cmd.Parameters.Clear()

                    _Query = " INSERT INTO SPECIALCAREDETL (SCC_SLNO, "
                    _Query = _Query & "                             SCN_CODE, "
                    _Query = _Query & "                             IP_NO, "
                    _Query = _Query & "                             SCD_DATE, "
                    _Query = _Query & "                             SCC_REMARKS, "
                    _Query = _Query & "                             DO_CODE, "
                    _Query = _Query & "                             US_CODE, "
                    _Query = _Query & "                             SCD_EDDATE, "
                    _Query = _Query & "                             MH_CODE) "
                    _Query = _Query & "     VALUES (?, "
                    _Query = _Query & "?, "
                    _Query = _Query & "             ?, "
                    _Query = _Query & "             sysdate, "
                    _Query = _Query & "             ?, "
                    _Query = _Query & "             ?, "
                    _Query = _Query & "             ?, "
                    _Query = _Query & "             sysdate, "
                    _Query = _Query & "             ?) "
                    cmd.Parameters.AddWithValue("SccSlNo", If(_Dto.SccSlNo, ""))
                    cmd.Parameters.AddWithValue("ScnCode", If(_Dto.ScnCode, ""))
                    cmd.Parameters.AddWithValue("IpNo", If(_Dto.IpNo, ""))
                    cmd.Parameters.AddWithValue("SccRemark", If(_Dto.SccRemark, ""))
                    cmd.Parameters.AddWithValue("DoCode", If(_Dto.DoCode, ""))
                    cmd.Parameters.AddWithValue("UserCode", If(_Dto.UserCode, ""))
                    cmd.Parameters.AddWithValue("MhCode", If(_Dto.MultiHospitalCode, ""))
                End If
                ' A single CommandText assignment and execute serve all three branches, so each
                ' branch must leave _Query and the parameter list matching each other.
                cmd.CommandText = _Query
                cmd.ExecuteNonQuery()
            Next
            sqlTrans.Commit()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Records the mark, remark and marking user on existing rows by SCC_SLNO, and stamps both
    ''' scd_markdate and SCD_EDDATE with sysdate. A serial that matches no row updates nothing and
    ''' raises no error. All DTOs share one transaction, so the batch succeeds or rolls back
    ''' together.
    ''' </summary>
    Public Function UpdateSpecialCareMarking(ByVal _SpclCareListDto As List(Of SpecialCareInstructionsDto)) As Boolean
        Dim sqlTrans As OleDb.OleDbTransaction
        Dim cmd As New OleDb.OleDbCommand
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _AppSettings As New AppSettings
        Dim _Query As String = ""
        Dim cancel As String
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            cmd.Connection = _OleDbConnection
            sqlTrans = _OleDbConnection.BeginTransaction()
            cmd.Transaction = sqlTrans
            For Each _Dto In _SpclCareListDto

                cmd.Parameters.Clear()
                _Query = " UPDATE SPECIALCAREDETL "
                _Query = _Query & "   SET scc_nurmark =?, scc_nurremark=?,"
                _Query = _Query & " scc_markuscode=?, SCD_EDDATE = sysdate,scd_markdate=sysdate "
                _Query = _Query & "       WHERE SCC_SLNO=? "


                cmd.CommandText = _Query
                ' Parameter order follows the "?" markers: mark, remark, user code, then the
                ' serial in the WHERE clause.
                cmd.Parameters.AddWithValue("NMark", If(_Dto.nmark, ""))
                cmd.Parameters.AddWithValue("NurRemark", If(_Dto.nurremark, ""))
                cmd.Parameters.AddWithValue("MarkUsCode", If(_Dto.Markuscode, ""))
                cmd.Parameters.AddWithValue("SccSlNo", If(_Dto.SccSlNo, ""))
                cmd.ExecuteNonQuery()
            Next
            sqlTrans.Commit()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Return False
        Finally
            cmd.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns non-cancelled request rows joined to their instruction description and doctor name,
    ''' newest SCD_DATE first, or Nothing on error. The join is written as WHERE equalities, so a
    ''' row whose SCN_CODE or DO_CODE has no match in the other table is left out. Dates come back
    ''' as formatted text, and MarkDate is null for rows never marked.
    ''' </summary>
    Public Function GetSpecialCareRequest(ByVal _SpclCareDto As SpecialCareInstructionsDto) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _Datatable As DataTable
        Dim cmd As New OleDb.OleDbCommand
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _Query As String = ""
        _Datatable = New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            cmd.Connection = _OleDbConnection
            _Query = " SELECT SPECIALCAREDETL.SCC_SLNO as SccSlno,SPECIALCAREDETL.SCC_NURMARK NMARK,SPECIALCAREDETL.SCC_NURREMARK NURREMARK, "
            _Query = _Query & "       to_char(SPECIALCAREDETL.SCD_MARKDATE,'dd/MM/yyyy hh12:mi am') as MarkDate, "
            _Query = _Query & "       SPECIALCAREDETL.SCN_CODE as ScnCode, "
            _Query = _Query & "       SPECIALCAREINSTRUCTION.SCC_DESC as SccDesc, "
            _Query = _Query & "       SPECIALCAREDETL.IP_NO as IpNo, "
            _Query = _Query & "       to_char(SPECIALCAREDETL.SCD_DATE,'dd/MM/yyyy hh12:mi:ss am') as ScdDate, "
            _Query = _Query & "       to_char(SPECIALCAREDETL.SCD_EDDATE,'dd/MM/yyyy hh12:mi:ss am') as ScdEdtDate, "
            _Query = _Query & "       SPECIALCAREDETL.SCC_REMARKS as SccRemark, "
            _Query = _Query & "       SPECIALCAREDETL.DO_CODE as DoCode, "
            _Query = _Query & "       DOCTOR.DOC_NAME as DocName "
            _Query = _Query & "  FROM SPECIALCAREDETL, SPECIALCAREINSTRUCTION,DOCTOR "
            _Query = _Query & " WHERE (SPECIALCAREDETL.SCN_CODE = SPECIALCAREINSTRUCTION.SCN_CODE) "
            _Query = _Query & " AND (SPECIALCAREDETL.DO_CODE = DOCTOR.DO_CODE) "
            _Query = _Query & " AND nvl(SPECIALCAREDETL.SCC_CANCEL,'N')='N' "
            ' IpNo and DoCode are optional filters. When both are set, their "?" markers appear in
            ' that order, which matches the order the parameters are added.
            If Not String.IsNullOrEmpty(_SpclCareDto.IpNo) Then
                _Query = _Query & "   AND SPECIALCAREDETL.IP_NO=?"
                cmd.Parameters.AddWithValue("IpNo", _SpclCareDto.IpNo)
            End If
            If Not String.IsNullOrEmpty(_SpclCareDto.DoCode) Then
                _Query = _Query & "   AND SPECIALCAREDETL.DO_CODE=?"
                cmd.Parameters.AddWithValue("DoCode", _SpclCareDto.DoCode)
            End If
            ' ScdDate is written into the SQL text as a string using the invariant culture, and
            ' to_date turns it back into a date on the database side. The comparison keeps rows
            ' whose SCD_DATE day, after trunc strips the time, falls on or before that value. This
            ' is the only filter that is always applied.
            _Query = _Query & "   AND trunc(SPECIALCAREDETL.SCD_DATE)<=to_date('" & _SpclCareDto.ScdDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am')"
            _Query = _Query & " ORDER BY SPECIALCAREDETL.SCD_DATE DESC"

            cmd.CommandText = _Query

            Using _OleDbDataReader = cmd.ExecuteReader()
                _Datatable.Load(_OleDbDataReader)
            End Using
            Return _Datatable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the code and description of every instruction linked to one template through the
    ''' template master and detail tables, sorted by description. Unlike GetDtSpecialCareItemList's
    ''' template path, it does not filter on SCC_STATUS and does not use the sort-order column. A
    ''' Nothing code is sent as an empty string.
    ''' </summary>
    Public Function GettemplateInstructions(ByVal TemplateCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim _Query As String = ""
        Dim _Id As String = ""
        Dim _Datatable As New DataTable
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            cmd.Connection = _OleDbConnection
            _Query = "SELECT SPECIALCAREINSTRUCTION.SCN_CODE,SPECIALCAREINSTRUCTION.SCC_DESC  FROM SPECIALCAREINSTRUCTION,SPECIALCARETEMPLATEMAST,SPECIALCARETEMPLATEDETL "
            _Query &= " WHERE SPECIALCARETEMPLATEMAST.SCC_CODE=SPECIALCARETEMPLATEDETL.SCC_CODE "
            _Query &= "   AND SPECIALCARETEMPLATEDETL.SCN_CODE=SPECIALCAREINSTRUCTION.SCN_CODE "
            _Query = _Query & "   AND SPECIALCARETEMPLATEMAST.SCC_CODE= ?  "
            _Query &= "   ORDER BY  SCC_DESC"
            cmd.CommandText = _Query
            cmd.Parameters.AddWithValue("TemplateCode", If(TemplateCode, ""))

            Using _OleDbDataReader = cmd.ExecuteReader()
                _Datatable.Load(_OleDbDataReader)
            End Using
            ' The explicit Close happens only on success. Dispose in Finally releases the
            ' connection on both paths.
            _OleDbConnection.Close()
            Return _Datatable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
End Class
