' Housekeeping data access for duty exchange between employees, for lookups of departments,
' outlets, shifts and scheduled staff, and for the per-MH-code housekeeping parameters.
' ExchangeDuty drives the main flow. It resolves a shift name through GETShiftCode, checks both
' employees' rows in HK_DUTYPLANDETL, swaps them with two updates in one transaction, and reports
' the outcome as text ending in -S or -E. SaveParameter writes the HKPARAMETER row that
' GetParamInfo reads, and it also moves outlets between types 'O' and 'H', which GetHKoutlets
' filters on. Dates go to Oracle as dd/MM/yyyy strings formatted with the invariant culture.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Web


Imports Cylaza.Sysatro.CAS.Core

Partial Public Class HouseKeepingDAL

    ''' <summary>
    ''' Finds the SH_CODE whose name contains the given text for the session's MH code; "night"
    ''' becomes the pattern "%NIGHT%". Because only the input is upper-cased, names must be stored
    ''' in upper case to match. When several names match, the first row returned is used. There is
    ''' no Catch, so database errors reach the caller after Finally closes the connection.
    ''' </summary>
    Public Function GETShiftCode(ByVal Shift As String) As String
        Dim objAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Dim Trans As OleDbTransaction = Nothing
        Dim result As Boolean = False
        Dim sshiftcode As String = ""
        Dim strResult As String = ""
        'Variables
        Dim oledrTemp As OleDbDataReader
        ' Open connection.
        _OleConn.ConnectionString = objAppSettings.GetConnectionString()
        Try
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            ' Start a local transaction
            Trans = _OleConn.BeginTransaction()
            ' The lookup only reads, and the transaction is disposed in Finally without being
            ' committed.
            _OleDbCommand.Transaction = Trans

            sSql = "   SELECT SH_CODE "
            sSql = sSql & "   FROM     SHIFTMAST "
            sSql = sSql & " WHERE SHC_NAME LIKE ? AND MH_CODE=?"

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("SHC_NAME", "%" & Shift.ToUpper() & "%")
            _OleDbCommand.Parameters.AddWithValue("MH_CODE", Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' No row gives Nothing, not DBNull, so that case goes to the Else branch. There
            ' CStr(Nothing) is Nothing, and the If fallback turns it into "". Only a row with a
            ' null SH_CODE takes the first branch.
            If IsDBNull(_OleDbCommand.ExecuteScalar()) Then
                sshiftcode = ""
            Else
                sshiftcode = If(CStr(_OleDbCommand.ExecuteScalar()), "")

                sSql = ""

            End If

        Finally
            If Trans IsNot Nothing Then Trans.Dispose()
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
        Return sshiftcode
    End Function


    ''' <summary>
    ''' Swaps two duty-plan rows. FROMEMP's duty in shift TRNSFERSHIFT on TRANSFERDATE goes to
    ''' TOEMP, and TOEMP's duty in shift _EXTOSHIFT on _EXTODATE goes to FROMEMP. TRNSFERSHIFT is a
    ''' shift name resolved through GETShiftCode, while _EXTOSHIFT must already be a code. The
    ''' returned text ends in "-S" on success or "-E" when refused or failed; an exception returns
    ''' Nothing after logging.
    ''' </summary>
    Public Function ExchangeDuty(ByVal FROMEMP As String, ByVal TRANSFERDATE As DateTime, ByVal TRNSFERSHIFT As String, ByVal TOEMP As String, ByVal DPSLNO As String, ByVal _EXTOSHIFT As String, ByVal _EXTODATE As DateTime, ByVal DUTYPE As String, ByVal REMARK1 As String, ByVal REMARK2 As String) As String
        Dim Trans As OleDbTransaction = Nothing
        Dim objAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Dim result As Boolean = False
        Dim sshiftcode As String = ""
        Dim strResult As String = ""
        'Variables
        Dim oledrTemp As OleDbDataReader
        Try
            ' GETShiftCode reassigns the shared _OleDbCommand and _OleConn fields, so it is called
            ' before this method sets up its connection.
            sshiftcode = GETShiftCode(TRNSFERSHIFT)
            If sshiftcode.Trim.Length <= 0 Then
                ' An unknown shift name stops the method here, before any connection or
                ' transaction work.
                Return "SHIFT CODE NOT FOUND" & "-E"
            End If
            ' Open connection.
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            ' Start a local transaction
            Trans = _OleConn.BeginTransaction()
            _OleDbCommand.Transaction = Trans
            Dim dpslno1 As String
            Dim dpslno2 As String
            sSql = ""
            sSql = "SELECT DP_SLNO FROM HK_DUTYPLANDETL WHERE EM_CODE=? AND SH_CODE=? " & _
                 " AND DPD_SDATE=to_date(?,'dd/MM/yyyy') "
            ' Check 1: TOEMP must hold a duty in _EXTOSHIFT on _EXTODATE, the row that FROMEMP
            ' will take over. The date is sent as a dd/MM/yyyy string and matched by to_date with
            ' the same mask. The time of day is therefore ignored, and the thread culture cannot
            ' change the format.
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("EM_CODE", If(TOEMP, ""))
            _OleDbCommand.Parameters.AddWithValue("SH_CODE", _EXTOSHIFT.Trim)
            _OleDbCommand.Parameters.AddWithValue("DPD_SDATE", _EXTODATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            dpslno2 = _OleDbCommand.ExecuteScalar
            ' No row means there is nothing to swap, so the method looks up names for the message
            ' and returns before any update. GetEmployee and GetHkShift take filter text, so
            ' quotes in the codes are doubled before embedding. Rows(0) throws if a lookup finds
            ' nothing, which ends in the Catch with a Nothing result.
            If IsNothing(dpslno2) Then
                Dim empname As String
                Dim dteemp As New DataTable
                dteemp = GetEmployee("HK", " and EMPMASTER.EM_CODE='" & Replace(TOEMP, "'", "''") & "'", "")
                empname = dteemp.Rows(0)("EMPNAME")
                dteemp.Dispose()

                Dim shiftname As String
                dteemp = New DataTable
                dteemp = GetHkShift("  SH_CODE='" & Replace(_EXTOSHIFT.Trim, "'", "''") & "'")
                shiftname = dteemp.Rows(0)("SHC_NAME")
                dteemp.Dispose()

                ' The date in this message uses the current culture's default format, unlike the
                ' invariant format sent to the database.
                Return "Failed to exchange !  " & empname & " has no duty in " & shiftname & " at " & _EXTODATE & " to exchange !-E"
            End If
            sSql = ""
            sSql = ""
            ' Check 2: FROMEMP must not already hold a duty in _EXTOSHIFT on _EXTODATE, or after
            ' the swap FROMEMP would have two rows in that slot.
            sSql = "SELECT DP_SLNO FROM HK_DUTYPLANDETL WHERE EM_CODE=? AND SH_CODE=?" & _
                " AND  DPD_SDATE=to_date(?,'dd/MM/yyyy') "
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("EM_CODE", If(FROMEMP, ""))
            _OleDbCommand.Parameters.AddWithValue("SH_CODE", _EXTOSHIFT.Trim)
            _OleDbCommand.Parameters.AddWithValue("DPD_SDATE", _EXTODATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            If IsNothing(_OleDbCommand.ExecuteScalar) Then

            Else
                Dim empname As String
                Dim dteemp As New DataTable
                dteemp = GetEmployee("HK", " and EMPMASTER.EM_CODE='" & Replace(FROMEMP, "'", "''") & "'", "")
                empname = dteemp.Rows(0)("EMPNAME")
                dteemp.Dispose()

                Dim shiftname As String
                dteemp = New DataTable
                dteemp = GetHkShift("  SH_CODE='" & Replace(_EXTOSHIFT.Trim, "'", "''") & "'")
                shiftname = dteemp.Rows(0)("SHC_NAME")
                dteemp.Dispose()
                Return "Failed to exchange !  " & empname & " has another duty in  " & shiftname & " shift at " & _EXTODATE & " !-E"
            End If

            sSql = ""

            ' Check 3: TOEMP must not already hold a duty in the resolved source shift on
            ' TRANSFERDATE. Since check 1 found TOEMP in the target slot, this also refuses a
            ' source and target that are the same slot. That keeps the second update from
            ' re-matching the row the first update just reassigned.
            sSql = "SELECT DP_SLNO FROM HK_DUTYPLANDETL WHERE EM_CODE=? AND SH_CODE=?" & _
            " AND  DPD_SDATE=to_date(?,'dd/MM/yyyy') "
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("EM_CODE", TOEMP.Trim)
            _OleDbCommand.Parameters.AddWithValue("SH_CODE", sshiftcode.Trim)
            _OleDbCommand.Parameters.AddWithValue("DPD_SDATE", TRANSFERDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            If IsNothing(_OleDbCommand.ExecuteScalar) Then

            Else
                Dim empname As String
                Dim dteemp As New DataTable
                dteemp = GetEmployee("HK", " and EMPMASTER.EM_CODE='" & Replace(TOEMP, "'", "''") & "'", "")
                empname = dteemp.Rows(0)("EMPNAME")
                dteemp.Dispose()

                Dim shiftname As String
                dteemp = New DataTable
                dteemp = GetHkShift("  SH_CODE='" & Replace(sshiftcode.Trim, "'", "''") & "'")
                shiftname = dteemp.Rows(0)("SHC_NAME")
                dteemp.Dispose()

                Return "Failed to exchange !  " & empname & " has anohter duty in  " & shiftname & " shift at " & _EXTODATE & " !-E"

            End If

            sSql = ""
            ' The first update hands FROMEMP's source row to TOEMP with REMARK2. Convert.ToBoolean
            ' turns any non-zero affected count into True and zero into False, so a missing source
            ' row fails the exchange.
            sSql = " UPDATE HK_DUTYPLANDETL SET EM_CODE=?,DPDC_DUTYTYPEREMARK=?,DPDC_DUTYTYPE=? WHERE  EM_CODE = ?    AND SH_CODE = ?  AND DPD_SDATE = TO_DATE (?, 'dd/MM/yyyy')"
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("NEW_EM_CODE", If(TOEMP, ""))
            _OleDbCommand.Parameters.AddWithValue("DPDC_DUTYTYPEREMARK", If(REMARK2, ""))
            _OleDbCommand.Parameters.AddWithValue("DPDC_DUTYTYPE", If(DUTYPE, ""))
            _OleDbCommand.Parameters.AddWithValue("EM_CODE", If(FROMEMP, ""))
            _OleDbCommand.Parameters.AddWithValue("SH_CODE", sshiftcode)
            _OleDbCommand.Parameters.AddWithValue("DPD_SDATE", TRANSFERDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            result = Convert.ToBoolean(_OleDbCommand.ExecuteNonQuery)

            ' The second update hands TOEMP's target row to FROMEMP with REMARK1. AndAlso with the
            ' earlier value carries a first-update failure forward, so both sides must touch at
            ' least one row.
            sSql = " UPDATE HK_DUTYPLANDETL SET EM_CODE=?,DPDC_DUTYTYPEREMARK=?,DPDC_DUTYTYPE=? WHERE  EM_CODE = ?    AND SH_CODE = ? AND DPD_SDATE = TO_DATE (?, 'dd/MM/yyyy')"
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("NEW_EM_CODE", If(FROMEMP, ""))
            _OleDbCommand.Parameters.AddWithValue("DPDC_DUTYTYPEREMARK", If(REMARK1, ""))
            _OleDbCommand.Parameters.AddWithValue("DPDC_DUTYTYPE", If(DUTYPE, ""))
            _OleDbCommand.Parameters.AddWithValue("EM_CODE", If(TOEMP, ""))
            _OleDbCommand.Parameters.AddWithValue("SH_CODE", _EXTOSHIFT.Trim)
            _OleDbCommand.Parameters.AddWithValue("DPD_SDATE", _EXTODATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            result = Convert.ToBoolean(_OleDbCommand.ExecuteNonQuery) AndAlso result


            ' Commits only when both sides moved. Otherwise the first update is rolled back, so
            ' neither employee's plan changes.
            If result = True Then
                Trans.Commit()
                _OleConn.Close()

                Return "Duty Exchanged Successfully-S"
            Else
                Trans.Rollback()
                _OleConn.Close()
                Return "Failed To Exchange Duty-E"
            End If
        Catch ex As Exception

            ' Trans is still Nothing when the failure came before BeginTransaction, such as an
            ' error from GETShiftCode or while opening the connection.
            If Trans IsNot Nothing Then Trans.Rollback()
            _OleConn.Close()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Lists active departments by description. A non-empty sfilter is a prefix matched against the
    ''' upper-cased description, so "rad" becomes "RAD%". Unlike most methods here, it uses local
    ''' command and connection variables and leaves the shared fields untouched. Dispose in Finally
    ''' also closes the connection.
    ''' </summary>
    Public Function GetDepartment(Optional ByVal sfilter As String = "") As DataTable

        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            ' Open connection.
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn

            strSQL = "Select A.DP_CODE, A.DPC_DESC from DEPARTMENT A where A.DPC_STATUS='Y' "

            If sfilter.Length > 0 Then
                strSQL = strSQL & "       and   upper(A.DPC_DESC) like ? order by  A.DPC_DESC "
                _OleDbCommand.Parameters.AddWithValue("DPC_DESC", sfilter.ToUpper & "%")
            Else
                strSQL = strSQL & " order by  A.DPC_DESC "
            End If

            _OleDbCommand.CommandText = strSQL
            Using dtrTemp As OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(dtrTemp)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns each distinct employee code and name in the duty plan identified by DP_SLNO, sorted
    ''' by name. A Nothing argument is sent as "".
    ''' </summary>
    Public Function GetScheduleBasedEmp(ByVal _dpslno As String) As DataTable
        Dim objAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Try
            ' Open connection.
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn

            sSql = "SELECT DISTINCT A.EM_CODE,B.EMC_NAME "
            sSql = sSql & "    FROM HK_DUTYPLANDETL A,empmaster b"
            sSql = sSql & "   WHERE "
            sSql = sSql & "  A.EM_CODE=B.EM_CODE and A.DP_SLNO=?  "
            sSql = sSql & "ORDER BY B.EMC_NAME ASC "

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("DP_SLNO", If(_dpslno, ""))
            ' Read record.

            Using oledrTemp As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(oledrTemp)
            End Using

            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' _filter is appended right after the employee join and before the shift join, so it must
    ''' begin with " and ". The (+) outer join keeps plan rows with no matching shift, leaving
    ''' SH_CODE and SHC_NAME null. DISTINCT collapses repeated employee, shift and week-off
    ''' combinations.
    ''' </summary>
    Public Function GetEmpShiftWoff(Optional ByVal _filter As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Try
            ' Open connection.
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn

            sSql = "SELECT DISTINCT A.EM_CODE,B.EMC_NAME,s.SH_CODE,s.SHC_NAME,A.WKOFF"
            sSql = sSql & "    FROM HK_DUTYPLANDETL A,empmaster b,shiftmast s"
            sSql = sSql & "   WHERE "
            sSql = sSql & "  A.EM_CODE=B.EM_CODE "
            If _filter.Trim.Length > 0 Then
                sSql = sSql & _filter
            End If
            sSql = sSql & "   and s.SH_CODE(+)=A.SH_CODE"
            sSql = sSql & "  ORDER BY B.EMC_NAME ASC "

            _OleDbCommand.CommandText = sSql
            ' Read record.

            Using oledrTemp As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(oledrTemp)
            End Using

            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' _filter "HK" selects active housekeeping outlets (type 'H') for the MH code. Any other value
    ''' selects active type 'O' outlets, with nvl counting a null type as 'O'. These are the two
    ''' types SaveParameter assigns.
    ''' </summary>
    Public Function GetHKoutlets(ByVal _filter As String, ByVal MHCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Try
            ' Open connection.
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn

            If _filter = "HK" Then
                sSql = "select OU_CODE, OUC_DESC  from outlet where OUC_MHCODE=? and OUC_STATUS='Y' and OUC_TYPE='H' "

            Else
                sSql = "select OU_CODE, OUC_DESC  from outlet where OUC_MHCODE=? and OUC_STATUS='Y' and  nvl(OUC_TYPE,'O')='O' "
            End If
            sSql = sSql & " order by OUC_DESC asc"

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("OUC_MHCODE", If(MHCode, ""))
            ' Read record.

            Using oledrTemp As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(oledrTemp)
            End Using

            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves the housekeeping parameters for one MH code in a single transaction. It inserts the
    ''' HKPARAMETER row if none exists and updates it otherwise, then resets the listed WholeOutlets
    ''' from 'H' to 'O' and marks the listed HKOutlets as 'H'. Returns True after commit and False
    ''' after rollback. The connection and transaction open before Try, so a failure there
    ''' propagates instead of returning False.
    ''' </summary>
    Public Function SaveParameter(ByVal _hklocationdto As HK_ParamterDto, ByVal MHCode As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim _OleDbCommand As OleDbCommand = New OleDbCommand
        Dim _OleConn As OleDbConnection = New OleDbConnection
        Dim Trans As OleDbTransaction
        Dim result As Integer
        Dim strSQL As String = ""
        Dim cnt As Integer = 0
        Dim sOutlets As String
        Dim sHkoutlets As String

        _OleConn.ConnectionString = objAppSettings.GetConnectionString()
        _OleConn.Open()
        _OleDbCommand.Connection = _OleConn
        ' Start a local transaction
        Trans = _OleConn.BeginTransaction()
        _OleDbCommand.Transaction = Trans

        Try
            With _hklocationdto
                strSQL = "select count(*) from HKPARAMETER where MH_CODE=?"
                _OleDbCommand.CommandText = strSQL
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("MH_CODE", If(MHCode, ""))
                ' count(*) decides between insert and update, so zero rows means insert and any
                ' other count updates every row for the code. A Nothing MHCode is stored and
                ' matched as "".
                cnt = _OleDbCommand.ExecuteScalar()
                If cnt = 0 Then
                    strSQL = "Insert into HKPARAMETER (HKC_DEFAULTOUTLET, HKC_SMSTOMOBILES, MH_CODE,HKC_ENABLEUSERGROUPWISERIGHTS) Values (?, ?, ?,?)"
                    _OleDbCommand.CommandText = strSQL
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("HKC_DEFAULTOUTLET", If(.DefaultOutlet, ""))
                    _OleDbCommand.Parameters.AddWithValue("HKC_SMSTOMOBILES", If(.ServiceMobileNums, ""))
                    _OleDbCommand.Parameters.AddWithValue("MH_CODE", If(MHCode, ""))
                    _OleDbCommand.Parameters.AddWithValue("HKC_ENABLEUSERGROUPWISERIGHTS", If(.UserGrpRight, ""))
                    _OleDbCommand.ExecuteNonQuery()
                Else
                    strSQL = "Update HKPARAMETER set HKC_DEFAULTOUTLET = ?, HKC_SMSTOMOBILES=?,HKC_ENABLEUSERGROUPWISERIGHTS=? where MH_CODE=?"
                    _OleDbCommand.CommandText = strSQL
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("HKC_DEFAULTOUTLET", If(.DefaultOutlet, ""))
                    _OleDbCommand.Parameters.AddWithValue("HKC_SMSTOMOBILES", If(.ServiceMobileNums, ""))
                    _OleDbCommand.Parameters.AddWithValue("HKC_ENABLEUSERGROUPWISERIGHTS", If(.UserGrpRight, ""))
                    _OleDbCommand.Parameters.AddWithValue("MH_CODE", If(MHCode, ""))
                    _OleDbCommand.ExecuteNonQuery()
                End If
                ' Runs before the HK marking, so an outlet listed in both collections ends up as
                ' 'H'. Only outlets currently typed 'H' are reset.
                If .WholeOutlets.Count > 0 Then
                    sOutlets = ""
                    For Each _outlet As HK_OutletsCommonDto In .WholeOutlets
                        ' Codes are inlined into an IN list rather than bound, so embedded quotes
                        ' are doubled. Example: outlets A and B give "A, B, ", which is trimmed to
                        ' "A, B," and cut to "A, B". Then ", " becomes "', '" and the whole is
                        ' wrapped, giving 'A', 'B'.
                        sOutlets = sOutlets + Replace(_outlet.Outlet, "'", "''") + ", "
                    Next
                    If Right(Trim(sOutlets), 1) = "," Then
                        sOutlets = Left(Trim(sOutlets), Len(Trim(sOutlets)) - 1)
                    End If
                    sOutlets = sOutlets.Replace(", ", "', '")
                    sOutlets = "'" + sOutlets + "'"
                    strSQL = "update outlet set OUC_TYPE='O' where OUC_MHCODE=? and  OUC_TYPE='H' and OU_CODE in (" + sOutlets + ")"
                    _OleDbCommand.CommandText = strSQL
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("OUC_MHCODE", If(MHCode, ""))
                    _OleDbCommand.ExecuteNonQuery()

                End If
                ' Marks every listed outlet of this MH code as housekeeping, whatever its previous
                ' type.
                If .HKOutlets.Count > 0 Then
                    sHkoutlets = ""
                    For Each _outlet As HK_OutletsHKDto In .HKOutlets
                        sHkoutlets = sHkoutlets + Replace(_outlet.Outlet, "'", "''") + ", "
                    Next
                    If Right(Trim(sHkoutlets), 1) = "," Then
                        sHkoutlets = Left(Trim(sHkoutlets), Len(Trim(sHkoutlets)) - 1)
                    End If
                    sHkoutlets = sHkoutlets.Replace(", ", "', '")
                    sHkoutlets = "'" + sHkoutlets + "'"
                    strSQL = "update outlet set OUC_TYPE='H' where OUC_MHCODE=? and OU_CODE in (" + sHkoutlets + ")"
                    _OleDbCommand.CommandText = strSQL
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("OUC_MHCODE", If(MHCode, ""))
                    _OleDbCommand.ExecuteNonQuery()
                End If
            End With

            Trans.Commit()
            _OleConn.Close()
            Return True
        Catch ex As Exception
            ' Any failed statement undoes the parameter row and both outlet updates together.
            Trans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the default outlet, SMS mobile list and user-group rights flag that SaveParameter
    ''' stores for this MH code. An empty table means none has been saved.
    ''' </summary>
    Public Function GetParamInfo(ByVal MHCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        _dt = New DataTable
        Try
            ' Open connection.
            _OleConn.ConnectionString = objAppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            sSql = "select HKC_DEFAULTOUTLET,  HKC_SMSTOMOBILES ,HKC_ENABLEUSERGROUPWISERIGHTS from HKPARAMETER where MH_CODE=?"
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("MH_CODE", If(MHCode, ""))
            ' Read record.
            Using oledrTemp As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _dt.Load(oledrTemp)
            End Using
            Return _dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

End Class
