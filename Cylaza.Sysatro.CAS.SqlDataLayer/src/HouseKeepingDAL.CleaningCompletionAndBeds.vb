' Records a cleaning result for a bed or housekeeping location and lists active beds to choose
' from. updateCompleteClRequest does all its work in one transaction: it locks the status table
' and takes the next status number. It then finds or creates an open request (status P or H), adds
' a status row and updates the location. When the status is C it closes the request, and it
' commits only if CleaningStatsuToBed then returns True. GetBedDet returns active beds with their
' nursing station, optionally limited by a housekeeping parameter to beds granted to the session
' user, and filtered by station and partial bed number. Both methods read hospital and user codes
' from the current ASP.NET session, reuse the class's command and connection fields, and log any
' exception before returning False or Nothing.
Imports System
Imports System.Data.OleDb
Imports System.Linq
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection


Partial Public Class HouseKeepingDAL

#Region "Variables"

#End Region

#Region "function"

#Region "UpdateRoom"

    ''' <summary>
    ''' Returns True only after the commit; on any exception it rolls back, logs and returns False.
    ''' The request number found or generated below is written back into the caller's DTO through
    ''' cReqNo.
    ''' </summary>
    Public Function updateCompleteClRequest(ByVal _cleaningReqDTO As CleaningRequestDto) As Boolean
        Dim _appsettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection

        Dim sSql As String = ""
        Dim lStNo As Long = 0
        Dim tr As OleDbTransaction
        Dim iRowAff As Integer = 0
        Dim sCreatedBy As String = ""
        Dim oFn As New ClassDbFunctions
        Dim sRemarks As String = ""
        Dim sDepCode As String = ""
        Dim sCreateRemark As String = "Request From HK"
        Try
            _OleConn.ConnectionString = _appsettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn

            ' Every statement below runs on this one command and transaction, so a failure at any
            ' step undoes the new request, the status row and the location change together.
            tr = _OleConn.BeginTransaction
            _OleDbCommand.Transaction = tr

            ' Next status number is the highest STAT_NO taken as a number, plus one. For
            ' example, 41 gives 42, and an empty table gives 0+1=1. It runs inside the
            ' transaction begun above.
            ' The table lock is held until commit or rollback, so concurrent results take
            ' their numbers one after another.
            _OleDbCommand.CommandText = " LOCK TABLE HK_CLEANINGSTATUS IN EXCLUSIVE MODE"
            _OleDbCommand.ExecuteNonQuery()
            sSql = " SELECT NVL(MAX(to_number(STAT_NO)),0)+1 NEXTCODE  FROM HK_CLEANINGSTATUS"
            _OleDbCommand.CommandText = sSql
            lStNo = CType(_OleDbCommand.ExecuteScalar(), Long)
            If IsDBNull(lStNo) Then lStNo = 1
            ' sCreateRemark becomes REQ_REASON only when a new request is created; ReqFrom "NS" is
            ' the only value that changes it from the HK default.
            If _cleaningReqDTO.ReqFrom = "NS" Then
                sCreateRemark = "Request From NS"
            End If

            sSql = ""
            _OleDbCommand.Parameters.Clear()
            ' With no request number given, an open request (P or H) is looked up by bed code when
            ' one is present, otherwise by location code. Appending "" turns a missing row into an
            ' empty string, which triggers creation of a new request below.
            If _cleaningReqDTO.cReqNo = "" Then
                sSql = " SELECT REQ_NO FROM  HK_CLEANING WHERE "
                If _cleaningReqDTO.sbedcode.Trim.Length > 0 Then
                    sSql += "  BD_CODE=?  "
                    _OleDbCommand.Parameters.AddWithValue("@BD_CODE", _cleaningReqDTO.sbedcode.Trim)
                Else
                    sSql += "  HL_CODE=?  "
                    _OleDbCommand.Parameters.AddWithValue("@HL_CODE", _cleaningReqDTO.sCleanedLocation.Trim)
                End If
                sSql += " and (REQ_STATUS='P' or  REQ_STATUS='H') "
            Else
                ' A supplied number is kept only while that request is still open; a completed or
                ' unknown number comes back as "", and a fresh request is created instead.
                sSql = " SELECT REQ_NO FROM  HK_CLEANING WHERE REQ_NO=?  and (REQ_STATUS='P' or  REQ_STATUS='H')  "
                _OleDbCommand.Parameters.AddWithValue("@REQ_NO", _cleaningReqDTO.cReqNo)
            End If
            _OleDbCommand.CommandText = sSql
            _cleaningReqDTO.cReqNo = _OleDbCommand.ExecuteScalar() & ""

            ' New request numbers come from the database function GEN_hkcleaning_SLNO, which
            ' receives the current year as literal text and the session hospital code as a
            ' parameter.
            If _cleaningReqDTO.cReqNo = "" Then
                Dim sPrefix = " Select  GEN_hkcleaning_SLNO("
                sSql = sPrefix & Date.Today.Year & ",?) from dual "
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("@MH_CODE", HttpContext.Current.Session("HOCODE") & "")
                _OleDbCommand.CommandText = sSql
                _cleaningReqDTO.cReqNo = _OleDbCommand.ExecuteScalar() & ""
                _OleDbCommand.Parameters.Clear()
                ' The new request's department is the department of the doctor's speciality for
                ' nurse-station requests that carry a doctor code; otherwise it is the department
                ' whose module code is HK. If no row matches, sDepCode stays "".
                If _cleaningReqDTO.ReqFrom = "NS" And _cleaningReqDTO.DoCode <> "" Then

                    sSql = " select department.dp_code  "
                    sSql += "from doctor,department,speciality  "
                    sSql += "where speciality.dp_code = department.dp_code  "
                    sSql += "and doctor.sp_code = speciality.sp_code  "
                    sSql += "and do_code =? "
                    _OleDbCommand.Parameters.AddWithValue("@DO_CODE", _cleaningReqDTO.DoCode)
                    _OleDbCommand.CommandText = sSql
                    sDepCode = _OleDbCommand.ExecuteScalar() & ""
                Else
                    sSql = "SELECT DP_CODE FROM department WHERE DPC_MODULECODE='HK'"
                    _OleDbCommand.CommandText = sSql
                    sDepCode = _OleDbCommand.ExecuteScalar() & ""

                End If
                ' The insert runs only if the function returned a number; the request starts in
                ' status P, and REQ_DATE is the database's Sysdate rather than the cleaned time.
                If _cleaningReqDTO.cReqNo <> "" Then
                    _OleDbCommand.Parameters.Clear()
                    sSql = " INSERT INTO HK_CLEANING ( REQ_NO , REQ_DATE , BD_CODE , REQ_STATUS , REQ_REASON , DP_CODE , US_CODE , MH_CODE,IP_NO,REQ_REMARKS) "
                    sSql += " VALUES ( ? ,"
                    sSql += " Sysdate, "
                    sSql += " ? , 'P' , ? , ? , "
                    sSql += "? , ?,?, "
                    sSql += " ? )  "
                    _OleDbCommand.Parameters.AddWithValue("@REQ_NO", _cleaningReqDTO.cReqNo)
                    _OleDbCommand.Parameters.AddWithValue("@BD_CODE", _cleaningReqDTO.sbedcode & "")
                    _OleDbCommand.Parameters.AddWithValue("@REQ_REASON", sCreateRemark)
                    _OleDbCommand.Parameters.AddWithValue("@DP_CODE", sDepCode)
                    _OleDbCommand.Parameters.AddWithValue("@US_CODE", HttpContext.Current.Session("USERCODE") & "")
                    _OleDbCommand.Parameters.AddWithValue("@MH_CODE", HttpContext.Current.Session("HOCODE") & "")
                    _OleDbCommand.Parameters.AddWithValue("@IP_NO", _cleaningReqDTO.ipno & "")
                    _OleDbCommand.Parameters.AddWithValue("@REQ_REMARKS", _cleaningReqDTO.sRemarks & "")

                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.ExecuteNonQuery()
                End If
            End If



            Dim _dto As CleaningRequestDto
            _dto = _cleaningReqDTO
            sSql = ""
            _OleDbCommand.Parameters.Clear()
            ' OleDb binds ? placeholders by position, not by name. For that reason the
            ' bed-or-location column chosen here and the parameter added for it below follow the
            ' same test and the same order.
            sSql = "  INSERT INTO HK_CLEANINGSTATUS ( "
            sSql += "STAT_NO,CL_DATE,CL_REMARKS,CL_STATUS,EM_CODE, "
            If _dto.sbedcode.Trim.Length > 0 Then
                sSql += "BD_CODE"
            Else
                sSql += "HL_CODE"
            End If
            sSql += ",MH_CODE,REQ_NO,US_CODE) VALUES ( "
            ' The status number and cleaned time are written into the SQL text. The time is
            ' formatted with the invariant culture in 24-hour form, for example 14:07:09, to match
            ' the hh24:mi:ss mask.
            sSql += " " & lStNo & ", "
            sSql += " to_date('" & _dto.dtCleanedDate.ToString("dd/MM/yyyy ", System.Globalization.CultureInfo.InvariantCulture) & " " & _dto.dtCleanedDate.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "

            sSql += "?, "
            _OleDbCommand.Parameters.AddWithValue("@CL_REMARKS", _dto.sRemarks.Trim)
            sSql += "?, "
            _OleDbCommand.Parameters.AddWithValue("@CL_STATUS", CStr(_dto.cStatus))
            sSql += "?, "
            _OleDbCommand.Parameters.AddWithValue("@EM_CODE", _dto.sEmpId.Trim)
            If _dto.sbedcode.Trim.Length > 0 Then
                sSql += "? "
                _OleDbCommand.Parameters.AddWithValue("@BD_CODE", _dto.sbedcode.Trim)
            Else
                sSql += "? "
                _OleDbCommand.Parameters.AddWithValue("@HL_CODE", _dto.sCleanedLocation.Trim)
            End If
            sSql += ",?,?,? )"
            _OleDbCommand.Parameters.AddWithValue("@MH_CODE", HttpContext.Current.Session("HOCODE") & "")
            _OleDbCommand.Parameters.AddWithValue("@REQ_NO", _dto.cReqNo.Trim)
            _OleDbCommand.Parameters.AddWithValue("@US_CODE", HttpContext.Current.Session("USERCODE") & "")


            _OleDbCommand.CommandText = sSql
            _OleDbCommand.ExecuteNonQuery()

            ' Whenever a location code is supplied, the location's CL_STATUS is set to the new
            ' status, even if a bed code was also given.
            If _dto.sCleanedLocation.Trim.Length > 0 Then
                sSql = ""
                _OleDbCommand.Parameters.Clear()
                sSql = " UPDATE HK_LOCATIONS SET CL_STATUS=? WHERE HL_CODE=? "
                _OleDbCommand.Parameters.AddWithValue("@CL_STATUS", CStr(_dto.cStatus))
                _OleDbCommand.Parameters.AddWithValue("@HL_CODE", _dto.sCleanedLocation.Trim())
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
            End If


            ' Only status C closes the request. The request number is normally set by this point,
            ' so the bed and location fallbacks apply only when it is empty. CLEANED_BY_NAME is
            ' taken from sRemarks. The CLEANED_EMPID parameter is added only when that column is
            ' in the statement, which keeps the positional order.
            If _dto.cStatus = "C" Then
                sSql = ""
                _OleDbCommand.Parameters.Clear()
                sSql = " UPDATE HK_CLEANING SET "
                sSql += "CLEANED_BY_NAME=?,"
                _OleDbCommand.Parameters.AddWithValue("@CLEANED_BY_NAME", _dto.sRemarks.Trim())
                sSql += "CLEANED_DATE=to_date('" & _dto.dtCleanedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & _dto.dtCleanedDate.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"

                If _dto.sEmpId.Trim.Length > 0 Then
                    sSql += "CLEANED_EMPID=?,"
                    _OleDbCommand.Parameters.AddWithValue("@CLEANED_EMPID", _dto.sEmpId)
                End If
                sSql += "REQ_STATUS='C'"
                If _dto.cReqNo <> "" Then
                    sSql += " WHERE REQ_NO=? AND (REQ_STATUS='P' or REQ_STATUS='H')"
                    _OleDbCommand.Parameters.AddWithValue("@REQ_NO", _dto.cReqNo)
                ElseIf _dto.sbedcode.Trim.Length > 0 Then
                    sSql += " WHERE BD_CODE=? AND (REQ_STATUS='P' or REQ_STATUS='H')"
                    _OleDbCommand.Parameters.AddWithValue("@BD_CODE", _dto.sbedcode)
                Else
                    sSql += " WHERE HL_CODE=? AND (REQ_STATUS='P' or REQ_STATUS='H')"
                    _OleDbCommand.Parameters.AddWithValue("@HL_CODE", _dto.sCleanedLocation & "")
                End If

                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()

            End If

            ' The bed step runs last, inside the same transaction; a False result is turned into
            ' an exception so the catch block rolls back every earlier write.
            Dim baval As Boolean = CleaningStatsuToBed(_cleaningReqDTO)
            If baval = False Then
                Throw New System.Exception("Error On Updating Bed")
            End If

            _dto = Nothing

            tr.Commit()
            _OleConn.Close()

            updateCompleteClRequest = True
        Catch ex As Exception

            ' tr is still Nothing when the failure happens before BeginTransaction, such as when
            ' the connection fails to open, so the rollback is skipped then.
            If tr IsNot Nothing Then tr.Rollback()

            _appsettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            updateCompleteClRequest = False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Returns BDC_NO, BD_CODE, NS_CODE, BDC_OCCUP and NSC_DESC for active beds, or Nothing on
    ''' error. Empty arguments skip their filters. _filter is appended verbatim, so it must be a
    ''' complete SQL fragment that starts with its own connector such as AND.
    ''' </summary>
    Public Function GetBedDet(Optional ByVal BdNo As String = "", Optional ByVal sNsCode As String = "", Optional ByVal _filter As String = "") As DataTable
        Dim _appsettings As New AppSettings


        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable

        Try
            _OleConn.ConnectionString = _appsettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn

            ' value holds the user-group-rights flag for the session outlet and hospital, with NVL
            ' turning a null into 'N'. Clearing the parameters lets the next queries bind from the
            ' first placeholder.
            Dim value
            sSql = " SELECT NVL (HKPARAMETER.HKC_ENABLEUSERGROUPWISERIGHTS, 'N') "
            sSql += "          HKC_ENABLEUSERGROUPWISERIGHTS "
            sSql += "  FROM HKPARAMETER "
            sSql = sSql & " WHERE HKPARAMETER.HKC_DEFAULTOUTLET = ? AND HKPARAMETER.MH_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("@OUTLET", HttpContext.Current.Session("OutletCode") & "")
            _OleDbCommand.Parameters.AddWithValue("@MH_CODE", HttpContext.Current.Session("HoCode") & "")
            _OleDbCommand.CommandText = sSql
            value = _OleDbCommand.ExecuteScalar
            _OleDbCommand.Parameters.Clear()

            ' With the flag set to Y, beds are joined to HK_USERGROUPRIGHTS and kept only where
            ' the right belongs to the session user, so beds not granted to that user are left
            ' out.
            If value = "Y" Then
                Dim value1
                Dim s1 As String = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "
                _OleDbCommand.CommandText = s1
                value1 = Convert.ToString(_OleDbCommand.ExecuteScalar)
                sSql = " SELECT BED.BDC_NO, BED.BD_CODE, BED.NS_CODE,BED.BDC_OCCUP,NSC_DESC "
                sSql += "  FROM BED,HK_USERGROUPRIGHTS,NURSTATION WHERE BED.BDC_STATUS = 'Y'  and BED.NS_CODE=NURSTATION.NS_CODE "
                sSql += " and    HK_USERGROUPRIGHTS.BD_CODE = BED.BD_CODE "

                If value1 <> "Y" Then
                    sSql = sSql & "                    AND HK_USERGROUPRIGHTS.US_CODE = ? "
                    _OleDbCommand.Parameters.AddWithValue("@US_CODE", HttpContext.Current.Session("UserCode") & "")
                Else
                    sSql = sSql & "                    AND HK_USERGROUPRIGHTS.US_CODE = ? "
                    _OleDbCommand.Parameters.AddWithValue("@US_CODE", HttpContext.Current.Session("UserCode") & "")
                End If


                If sNsCode.Trim.Length > 0 Then
                    sSql = sSql & "  AND BED.NS_CODE = ? "
                    _OleDbCommand.Parameters.AddWithValue("@NS_CODE", sNsCode)
                End If


                ' The bed number matches as a substring, so "12" matches both "112" and "B12A".
                If BdNo.Trim.Length > 0 Then
                    sSql &= " AND BED.BDC_NO LIKE '%' || ? || '%'"
                    _OleDbCommand.Parameters.AddWithValue("@BDC_NO", BdNo)
                End If


                If _filter.Trim.Length > 0 Then
                    sSql &= _filter
                End If

            Else
                ' Without the flag, every active bed (BDC_STATUS Y) is listed with its nursing
                ' station description, and no rights table is joined.
                sSql = " SELECT BED.BDC_NO, BED.BD_CODE, BED.NS_CODE,BED.BDC_OCCUP,NSC_DESC "
                sSql += "  FROM BED,NURSTATION WHERE BED.BDC_STATUS = 'Y' and BED.NS_CODE=NURSTATION.NS_CODE "

                If sNsCode.Trim.Length > 0 Then
                    sSql = sSql & "  AND BED.NS_CODE = ? "
                    _OleDbCommand.Parameters.AddWithValue("@NS_CODE", sNsCode)
                End If


                If BdNo.Trim.Length > 0 Then
                    sSql &= " AND BED.BDC_NO LIKE '%' || ? || '%'"
                    _OleDbCommand.Parameters.AddWithValue("@BDC_NO", BdNo)
                End If


                If _filter.Trim.Length > 0 Then
                    sSql &= _filter
                End If

            End If
            ' The ordering is appended after all optional filters, so the rows come grouped by
            ' station description and then by bed number.
            sSql += " order by NSC_DESC,bdc_no asc"
            _OleDbCommand.CommandText = sSql

            ' The reader is closed by Using once Load has copied every row into the DataTable,
            ' before the connection is disposed in Finally.
            Using _dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_dr)
            End Using


            Return _dt
        Catch ex As Exception
            _appsettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function
#End Region

End Class
