' Reads and writes dialysis plans, plan checklist answers, visit lists and visit start times
' through OLE DB, using Oracle SQL syntax (NVL, DECODE, to_date and (+) outer joins). Each method
' opens its own connection from AppSettings.GetConnectionString, binds values to the ?
' placeholders by position, and disposes the command and connection in Finally. Read methods
' return a filled DataTable, or log the error and return Nothing. The two write methods run inside
' a transaction, roll back on error and return False. Every failure path builds its log line from
' HttpContext.Current.Request, so these methods expect to run during an active web request.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization

Partial Public Class DialysisDAL

    ''' <summary>
    ''' Returns the plan rows for one visit, each with the description of its access type added as
    ''' ACESSDESC.
    ''' </summary>
    Public Function GetHDialysisPlanDT(ByVal _DVSLNO As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _DataTable As DataTable
        Dim _QueryStr As String = ""
        Dim _Connection As New OleDb.OleDbConnection
        Dim _OleCmd As New OleDb.OleDbCommand
        Dim _CommandStr As String
        Try
            _QueryStr = ""
            _Connection.ConnectionString = _AppSettings.GetConnectionString
            _Connection.Open()
            _OleCmd.Connection = _Connection
            _DataTable = New DataTable
            ' The (+) on DIALACCESS makes an outer join, so a plan with no access type or an
            ' unknown code still comes back, with a null ACESSDESC.
            _QueryStr = "SELECT DIALYSISPLAN.*,DIALACCESS.ASC_DESC ACESSDESC FROM DIALYSISPLAN,DIALACCESS " _
               & " WHERE  DIALYSISPLAN.DPC_ACC_TYPE=DIALACCESS.AS_CODE(+) AND " _
                 & " DV_SLNO = ?"

            _OleCmd.CommandText = _QueryStr
            ' A Nothing visit number is bound as an empty string instead of raising an error.
            _OleCmd.Parameters.AddWithValue("?", If(_DVSLNO, ""))
            Using _Reader As OleDbDataReader = _OleCmd.ExecuteReader
                _DataTable.Load(_Reader)
            End Using
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleCmd.Dispose()
            _Connection.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Builds the full visit listing: visit columns plus patient, prescription, doctor, session,
    ''' equipment, dialyzer, dialysate and plan details. Results are ordered by visit date.
    ''' </summary>
    Public Function GetDialysisVisits(ByVal _DVSLNO As String, Optional ByVal _Filter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim _DataTable As DataTable
        Dim _QueryStr As String = ""
        Dim _Connection As New OleDb.OleDbConnection
        Dim _OleCmd As New OleDb.OleDbCommand
        Dim _CommandStr As String
        Try
            _QueryStr = ""
            _Connection.ConnectionString = _AppSettings.GetConnectionString
            _Connection.Open()
            _OleCmd.Connection = _Connection
            _DataTable = New DataTable
            ' Patient, prescription, doctor and session are inner joins, so a visit without a
            ' matching row in any of them is left out. Equipment, dialyzer brand, dialysate type
            ' and plan use (+), so gaps there only give null columns. The DECODE maps PTC_SEX M, F
            ' and T to words and maps O, null and any other code to Other.
            _QueryStr = " SELECT DV.*, " _
                            & "         P.PTC_PTNAME, " _
                            & "         DP.DPD_STARTDATE, " _
                            & "         DP.DPN_DRYWEIGHT, " _
                            & "         DP.DVC_PATIENTSTATUS, " _
                            & "         DP.DPD_STARTDATE, " _
                            & "         NVL (DP.DPC_HIV, 'N') DPC_HIV, " _
                            & "         NVL (DP.DPC_HCV, 'N') DPC_HCV, " _
                            & "         NVL (DP.DPC_HBV, 'N') DPC_HBV, " _
                            & "         EQ.EQ_NAME, " _
                            & "         Db.DBC_DESC, " _
                            & "         DT.DTC_DESC, " _
                            & "         NVL (DP.DPC_HBSAB, 'N') DPC_HBSAB, " _
                            & "         DP.DO_CODE, " _
                            & "         D.DOC_NAME, " _
                            & "         DECODE (P.PTC_SEX,  'M', 'Male',  'F', 'Female',  'T',  'Transgender',  'O',  'Other', 'Other') PTC_SEX, " _
                            & "         DL.DSC_DESC, " _
                            & "         DP.DPD_HBV_DATE, " _
                            & "         DP.DPD_HCV_DATE, " _
                            & "         DP.DPD_HIV_DATE, " _
                            & "         DP.DPD_HBSAB_DATE, " _
                            & "         DN.DPN_OUTSIDEHDCOUNT, " _
                            & "         DP.DPC_ANTIHBSABRESULT, " _
                            & " (SELECT bloodgroup.bgc_alias " _
                            & " FROM  " _
                            & "   bloodgroup " _
                            & " WHERE bloodgroup.bg_code=DV.DVC_BG_CODE) bgc_alias,DVC_LDMACHINE,DVC_LDDIALYSERTYPE,DVN_LDREUSENO " _
                            & "    FROM DIALYSISVISIT DV, " _
                            & "         PATIENT P, " _
                            & "         DIALYSIS_PRESCRIPTION DP, " _
                            & "         EQUIPMENTS EQ, " _
                            & "         Dialyzerbrand Db," _
                            & "         DIALYSATETYPE DT, " _
                            & "         doctor D, " _
                            & "         DIALYSISSESSION DL, " _
                            & "         Dialysisplan DN " _
                            & "   WHERE     DV.PT_NO = P.PT_NO " _
                            & "         AND DP.DO_CODE = D.DO_CODE " _
                            & "         AND DL.DS_CODE = DV.DS_CODE " _
                            & "         AND DV.DP_SLNO = DP.DP_SLNO " _
                            & "         AND DV.DVC_PDMACHINE = EQ.EQ_CODE(+) " _
                            & "         AND DV.Dvc_Pddialyzerbrand = Db.Db_CODE(+) " _
                            & "         AND dv.dv_slno = DN.DV_SLNO(+) " _
                            & "         AND DV.DVC_PDDIALYSERTYPE = DT.DT_CODE(+) "
            ' An empty or all-space visit number leaves out the DV_SLNO condition and lists every
            ' visit that passes the joins. A Nothing value throws here, which is then logged and
            ' returns Nothing.
            If _DVSLNO.Trim.Length > 0 Then
                _QueryStr &= "       AND  DV.DV_SLNO = ?"
                _OleCmd.Parameters.AddWithValue("?", _DVSLNO)
            End If
            If _Filter.Trim.Length > 0 Then
                ' The trimmed filter is appended as raw SQL after the joins and before ORDER BY.
                ' It must start with its own AND and carry literal values, because the only
                ' parameter this method binds is the visit number.
                _QueryStr &= _Filter.Trim
            End If
            _QueryStr &= " order by dvd_date"
            _OleCmd.CommandText = _QueryStr
            Using _Reader As OleDbDataReader = _OleCmd.ExecuteReader
                _DataTable.Load(_Reader)
            End Using
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleCmd.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same select as GetDialysisVisits, but for every visit of one patient instead of one
    ''' visit.
    ''' </summary>
    Public Function GetDialysisVisitsDetails(ByVal pt_no As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _DataTable As DataTable
        Dim _QueryStr As String = ""
        Dim _Connection As New OleDb.OleDbConnection
        Dim _OleCmd As New OleDb.OleDbCommand
        Dim _CommandStr As String
        Try
            _QueryStr = ""
            _Connection.ConnectionString = _AppSettings.GetConnectionString
            _Connection.Open()
            _OleCmd.Connection = _Connection
            _DataTable = New DataTable
            _QueryStr = " SELECT DV.*, " _
                            & "         P.PTC_PTNAME, " _
                            & "         DP.DPD_STARTDATE, " _
                            & "         DP.DPN_DRYWEIGHT, " _
                            & "         DP.DVC_PATIENTSTATUS, " _
                            & "         DP.DPD_STARTDATE, " _
                            & "         NVL (DP.DPC_HIV, 'N') DPC_HIV, " _
                            & "         NVL (DP.DPC_HCV, 'N') DPC_HCV, " _
                            & "         NVL (DP.DPC_HBV, 'N') DPC_HBV, " _
                            & "         EQ.EQ_NAME, " _
                            & "         Db.DBC_DESC, " _
                            & "         DT.DTC_DESC, " _
                            & "         NVL (DP.DPC_HBSAB, 'N') DPC_HBSAB, " _
                            & "         DP.DO_CODE, " _
                            & "         D.DOC_NAME, " _
                            & "         DECODE (P.PTC_SEX,  'M', 'Male',  'F', 'Female',  'T',  'Transgender',  'O',  'Other', 'Other') PTC_SEX, " _
                            & "         DL.DSC_DESC, " _
                            & "         DP.DPD_HBV_DATE, " _
                            & "         DP.DPD_HCV_DATE, " _
                            & "         DP.DPD_HIV_DATE, " _
                            & "         DP.DPD_HBSAB_DATE, " _
                            & "         DN.DPN_OUTSIDEHDCOUNT, " _
                            & "         DP.DPC_ANTIHBSABRESULT, " _
                            & " (SELECT bloodgroup.bgc_alias " _
                            & " FROM  " _
                            & "   bloodgroup " _
                            & " WHERE bloodgroup.bg_code=DV.DVC_BG_CODE) bgc_alias,DVC_LDMACHINE,DVC_LDDIALYSERTYPE,DVN_LDREUSENO " _
                            & "    FROM DIALYSISVISIT DV, " _
                            & "         PATIENT P, " _
                            & "         DIALYSIS_PRESCRIPTION DP, " _
                            & "         EQUIPMENTS EQ, " _
                            & "         Dialyzerbrand Db," _
                            & "         DIALYSATETYPE DT, " _
                            & "         doctor D, " _
                            & "         DIALYSISSESSION DL, " _
                            & "         Dialysisplan DN " _
                            & "   WHERE     DV.PT_NO = P.PT_NO " _
                            & "         AND DP.DO_CODE = D.DO_CODE " _
                            & "         AND DL.DS_CODE = DV.DS_CODE " _
                            & "         AND DV.DP_SLNO = DP.DP_SLNO " _
                            & "         AND DV.DVC_PDMACHINE = EQ.EQ_CODE(+) " _
                            & "         AND DV.Dvc_Pddialyzerbrand = Db.Db_CODE(+) " _
                            & "         AND dv.dv_slno = DN.DV_SLNO(+) " _
                            & "         AND DV.DVC_PDDIALYSERTYPE = DT.DT_CODE(+) "
            _QueryStr &= "       AND  DV.pt_no = ?"
            ' NVL treats a null status as 'N', so visits with no status are excluded along with
            ' those marked 'N'.
            _QueryStr &= "       AND  NVL(DV.DVC_STATUS,'N') <> 'N'"
            _QueryStr &= " order by dvd_date"
            _OleCmd.CommandText = _QueryStr
            ' Binding after CommandText is set is fine because the query has only one placeholder,
            ' and OLE DB binds by position when the command runs.
            _OleCmd.Parameters.AddWithValue("?", If(pt_no, ""))
            Using _Reader As OleDbDataReader = _OleCmd.ExecuteReader
                _DataTable.Load(_Reader)
            End Using
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleCmd.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes one checklist answer for a visit. Mode 'N' inserts a row and mode 'E' updates the
    ''' existing row. Any other mode runs no statement, but still commits and returns True.
    ''' </summary>
    Public Function SaveUpdateHDPlanList(ByVal _HDPlanListDTO As HDialysisPlanListDTO, Optional _Mode As Char = "E"c) As Boolean
        Dim _Txn As OleDbTransaction = Nothing
        Dim _AppSettings As New AppSettings
        ' These are instance fields, not locals, so one DialysisDAL instance must not run this
        ' method alongside another call that uses the same fields.
        _OleDbCommand = New OleDb.OleDbCommand
        _OleConn = New OleDb.OleDbConnection
        Dim _QueryStr As String = ""
        Dim _NewCode As Long = 0
        Dim _SessEditOtherStatus As String = "N"
        Try
            _OleConn.ConnectionString = _AppSettings.GetConnectionString
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            ' The transaction begins after the connection opens. If Open fails, _Txn is still
            ' Nothing, and the Catch block skips the rollback.
            _Txn = _OleConn.BeginTransaction()
            _OleDbCommand.Transaction = _Txn

            If _Mode = "N" Then
                'Insert
                With _HDPlanListDTO
                    _QueryStr = " INSERT INTO DIALYSISPLAN_LIST ( "
                    _QueryStr &= "DV_SLNO,HQ_ID,HQ_VALUE)"
                    _QueryStr &= "VALUES (  "
                    _QueryStr = _QueryStr & "?,?,?)  "
                    _OleDbCommand.CommandText = _QueryStr
                    ' In insert mode, a Nothing visit number or question id is written as an empty
                    ' string.
                    _OleDbCommand.Parameters.AddWithValue("?", If(.DvSlno, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", If(.QuestionId, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(.Value))
                    _OleDbCommand.ExecuteNonQuery()
                End With
            ElseIf _Mode = "E" Then
                With _HDPlanListDTO
                    _QueryStr = " UPDATE DIALYSISPLAN_LIST "
                    _QueryStr &= "SET    "

                    ' Parameters are added in placeholder order: the value first, then DV_SLNO,
                    ' then HQ_ID.
                    _QueryStr = _QueryStr & "    HQ_VALUE      = ?             "
                    _QueryStr = _QueryStr & " WHERE  DV_SLNO    =  ? and HQ_ID=?"

                    _OleDbCommand.CommandText = _QueryStr
                    _OleDbCommand.Parameters.AddWithValue("?", CStr(.Value))
                    ' In edit mode, Trim throws on a Nothing visit number or question id, so the
                    ' transaction rolls back and the method returns False.
                    _OleDbCommand.Parameters.AddWithValue("?", .DvSlno.Trim)
                    _OleDbCommand.Parameters.AddWithValue("?", .QuestionId.Trim)
                    ' The affected row count is not checked, so an update that matches no row
                    ' still commits and returns True.
                    _OleDbCommand.ExecuteNonQuery()
                End With
            End If

            _Txn.Commit()
            _OleConn.Close()

            Return True
        Catch ex As Exception
            If _Txn IsNot Nothing Then _Txn.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the saved answers for one visit, limited to the questions in one group, each with
    ''' its question text.
    ''' </summary>
    Public Function GetHDialysisPlanListDT(ByVal _DVSLNO As String, ByVal GroupId As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _DataTable As DataTable
        Dim _QueryStr As String = ""
        Dim _Connection As New OleDb.OleDbConnection
        Dim _OleCmd As New OleDb.OleDbCommand
        Dim _CommandStr As String
        Try
            _QueryStr = ""
            _Connection.ConnectionString = _AppSettings.GetConnectionString
            _Connection.Open()
            _OleCmd.Connection = _Connection
            _DataTable = New DataTable
            ' DECODE turns a stored 'Y' into the text 'True'; every other value, including null,
            ' becomes 'False'. Because of the inner join on HD_QUESTIONS, a question with no saved
            ' answer for the visit does not appear.
            _QueryStr = "SELECT D.DV_SLNO,D.HQ_ID,DECODE(D.HQ_VALUE,'Y','True','False') statusvalue,H.HQ_QUESTION "
            _QueryStr = _QueryStr & " FROM DIALYSISPLAN_LIST D,HD_QUESTIONS H WHERE D.DV_SLNO=? AND D.HQ_ID=H.HQ_ID AND H.HQ_GID=?"

            _OleCmd.CommandText = _QueryStr
            _OleCmd.Parameters.AddWithValue("?", If(_DVSLNO, ""))
            _OleCmd.Parameters.AddWithValue("?", If(GroupId, ""))
            Using _Reader As OleDbDataReader = _OleCmd.ExecuteReader
                _DataTable.Load(_Reader)
            End Using
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleCmd.Dispose()
            _Connection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Marks a visit as started by setting its status to 'S' and storing the start time and the
    ''' code of the staff member who started it. Returns True when at least one row was updated.
    ''' </summary>
    Public Function UpdateDialStartTime(ByVal DV_slno As String, ByVal startDate As Date, ByVal User As String) As Boolean

        Dim _AppSettings As New AppSettings
        Dim _OleCmd As New OleDb.OleDbCommand
        Dim _Connection As New OleDb.OleDbConnection
        Dim _OleTransaction As OleDbTransaction = Nothing
        Dim _Status As Boolean = False
        Dim _QueryStr As String = ""
        Dim err As Exception
        Try

            _Connection.ConnectionString = _AppSettings.GetConnectionString
            _Connection.Open()
            _OleCmd.Connection = _Connection
            Dim _CommandStr As String = ""
            _OleTransaction = _Connection.BeginTransaction
            _OleCmd.Transaction = _OleTransaction

            _CommandStr = " update dialysisvisit set DVC_STATUS='S', DVD_STARTTIME= to_date(?" _
                                                                                       & ",'dd/MM/yyyy HH:MI:SS AM')," _
                                                                                       & "DVC_STARTSTAFFCODE=? where DV_SLNO=? "

            _OleCmd.CommandText = _CommandStr
            ' The date is formatted with InvariantCulture in a 12-hour form that matches the
            ' Oracle mask, where HH is a 12-hour hour and AM accepts AM or PM. For example,
            ' 14:07:09 is sent as 02:07:09 PM, and the mask reads it back as 14:07:09.
            _OleCmd.Parameters.AddWithValue("?", startDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
            ' User.Trim throws on Nothing, so a missing user ends in rollback and a False result.
            _OleCmd.Parameters.AddWithValue("?", User.Trim)
            _OleCmd.Parameters.AddWithValue("?", If(DV_slno, ""))
            ' The affected row count is converted to Boolean: 0 gives False and any other count
            ' gives True. Even with a False result, the transaction is still committed.
            _Status = _OleCmd.ExecuteNonQuery()

            _OleTransaction.Commit()

            _Connection.Close()
            Return _Status

        Catch ex As Exception
            If _OleTransaction IsNot Nothing Then _OleTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleCmd.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored start time and the starting staff code for one visit. The table holds one
    ''' row per matching visit, or no rows when none match.
    ''' </summary>
    Public Function getDialStartTime(ByVal Dv_Slno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleCmd As New OleDb.OleDbCommand
        Dim _Connection As New OleDb.OleDbConnection
        Dim StartTime As DataTable
        Dim _QueryStr As String = ""
        Dim err As Exception
        StartTime = New DataTable
        Try

            _Connection.ConnectionString = _AppSettings.GetConnectionString
            _Connection.Open()
            _OleCmd.Connection = _Connection
            ' TO_CHAR returns the time as text in 12-hour form with minutes only. For example,
            ' 14:07:09 comes back as 02:07 PM with the day, month name and year before it, and a
            ' null start time gives a null StartTime.
            _QueryStr = "SELECT TO_CHAR(DVD_STARTTIME,'DD-Mon-YYYY HH12:MI AM')StartTime,DVC_STARTSTAFFCODE "
            _QueryStr = _QueryStr & " FROM dialysisvisit WHERE DV_SLNO=?"

            _OleCmd.CommandText = _QueryStr
            _OleCmd.Parameters.AddWithValue("?", If(Dv_Slno, ""))
            Using _Reader As OleDbDataReader = _OleCmd.ExecuteReader
                StartTime.Load(_Reader)
            End Using
            Return StartTime

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' The empty table created above is not returned on failure; callers get Nothing
            ' instead.
            Return Nothing
        Finally
            ' Close is called before Dispose on every path. On a connection that never opened or
            ' is already closed, Close does nothing.
            _Connection.Close()
            _OleCmd.Dispose()
            _Connection.Dispose()

        End Try
    End Function

End Class
