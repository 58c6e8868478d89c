' Reads and writes RECORDREQUISITION rows and the lookups around them through OleDb. Each public
' method opens its own connection from AppSettings.GetConnectionString, runs one statement or one
' transaction, and disposes the command and connection in Finally. GetOutlet, GetPatient and
' GetChartDate feed lookup data, and ChartIssueDetails and SearchchartIssue read saved
' requisitions back. SaveChartIssue inserts, edits or cancels a requisition depending on its mode
' flag, and for edit and cancel it also writes an APPLOG row in the same transaction. Caught
' exceptions are logged through SaveTextToFile and turned into Nothing or False, so callers must
' test for those values.
Imports Cylaza.Sysatro.CAS.Core
Public Class OPChartIssueDAL

    ''' <summary>
    ''' Appends a positional "?" parameter typed as VarWChar, so every value is bound as text and
    ''' the database converts it. OleDb matches parameters by order, not by name, so calls must
    ''' follow the placeholder order in the SQL. A Nothing value becomes DBNull, which is stored as
    ''' SQL NULL.
    ''' </summary>
    Private Shared Sub AddParameter(command As OleDb.OleDbCommand, value As String)
        Dim parameter As OleDb.OleDbParameter = command.Parameters.Add("?", OleDb.OleDbType.VarWChar)
        If value Is Nothing Then
            parameter.Value = DBNull.Value
        Else
            parameter.Value = value
        End If
    End Sub

    ''' <summary>
    ''' Returns OU_CODE and OUC_DESC for outlets whose OUC_STATUS is 'Y' and that also satisfy the
    ''' caller's SQL condition.
    ''' </summary>
    Public Function GetOutlet(Filter As String) As DataTable

        'To pick application settings from webconfig
        Dim _appSettings As New AppSettings
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _oleDbConnection As New OleDb.OleDbConnection
        Dim _Query As String = ""
        Dim _dt As New DataTable

        Try

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString

            _oleDbConnection.Open()

            _oleDbCommand.Connection = _oleDbConnection

            _Query = " select OUTLET.OU_CODE ,OUTLET.OUC_DESC  From outlet "

            ' Filter is pasted after "and" as raw SQL, so it must be a complete, non-empty
            ' condition. An empty Filter leaves a dangling "and", which makes the statement fail,
            ' and the method then logs the error and returns Nothing.
            _Query += "where OUTLET.OUC_STATUS ='Y' and " & Filter
            _oleDbCommand.CommandText = _Query
            ' Load copies every row into _dt before the reader is closed, so the table stays
            ' usable after the connection is disposed. When no rows match, the caller gets an
            ' empty table, not Nothing.
            Using _reader As OleDb.OleDbDataReader = _oleDbCommand.ExecuteReader()
                _dt.Load(_reader)
            End Using

            Return _dt

        Catch ex As Exception
            ' The log text reads Web.HttpContext.Current.Request.RawUrl, so this catch block, like
            ' the ones below, expects to run inside an HTTP request.
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing here means a failure, which is distinct from an empty table meaning no
            ' matching rows.
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up one patient by number within one hospital code, joined to SALUTATION for the alias.
    ''' The image name and path are aliased as PtPhoto and path, and callers read those column
    ''' names.
    ''' </summary>
    Public Function GetPatient(ptno As String, hocode As String) As DataTable

        'To pick application settings from webconfig
        Dim _appSettings As New AppSettings
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _oleDbConnection As New OleDb.OleDbConnection
        Dim _Query As String = ""
        Dim _dt As New DataTable

        Try

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString

            _oleDbConnection.Open()

            _oleDbCommand.Connection = _oleDbConnection

            _Query = " select ptc_ptname , pt_no , ptc_loadd1 , ptc_loadd2 , ptc_loadd3 , ptc_loadd4 , PTN_YEARAGE , PTN_MONTHAGE , "
            _Query = _Query & " PTN_DAYAGE,PTC_MOBILE , PTC_LOPIN , patient.SA_CODE ,SALUTATION.SAC_ALIAS,PATIENT.PTC_PATIENTIMAGENAME PtPhoto,PATIENT.PTC_PATIENTIMAGEPATH path "
            _Query = _Query & " from patient,salutation  "
            ' The inner join to SALUTATION means a patient whose SA_CODE has no salutation row
            ' returns no rows at all.
            _Query = _Query & " where SALUTATION.SA_CODE =PATIENT.SA_CODE  and  pt_no =?  and PATIENT.PTC_MHCODE =?  "
            _oleDbCommand.CommandText = _Query
            ' Bound in placeholder order: ptno first for pt_no, then hocode for PTC_MHCODE.
            AddParameter(_oleDbCommand, ptno)
            AddParameter(_oleDbCommand, hocode)
            Using _reader As OleDb.OleDbDataReader = _oleDbCommand.ExecuteReader()
                _dt.Load(_reader)
            End Using

            Return _dt

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the next yearly serial for module 'OPB' and transaction 'CRQ' under one hospital
    ''' code, as text. It only reads LASTSLNOOPYEARLY and does not store the new value.
    ''' </summary>
    Public Function GetSlno(hocode As String, Layear As Integer) As String

        'To pick application settings from webconfig
        Dim _appSettings As New AppSettings
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _oleDbConnection As New OleDb.OleDbConnection
        Dim _Query As String = ""
        Dim _result As String = ""
        Dim _dt As New DataTable

        Try

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString

            _oleDbConnection.Open()

            _oleDbCommand.Connection = _oleDbConnection
            ' NVL turns a NULL last serial into 0, so a stored 41 yields 42 and a NULL yields 1.
            _Query = "SELECT ( NVL ( LAN_LASTSLNO , 0 ) + 1 ) FROM LASTSLNOOPYEARLY" _
                   & " WHERE LNC_MODULE ='OPB' and LNC_TRANS ='CRQ' and mh_code =? and La_Year =?  "
            _oleDbCommand.CommandText = _Query
            AddParameter(_oleDbCommand, hocode)
            ' The year is sent as text, like every parameter, and the database converts it when
            ' comparing with La_Year.
            AddParameter(_oleDbCommand, CStr(Layear))
            ' When no row matches, ExecuteScalar returns Nothing and so does the method. The same
            ' holds on an error, because the catch also returns Nothing.
            _result = _oleDbCommand.ExecuteScalar

            Return _result

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Reads opd_wdate from VW_OPPARAM for the hospital code held in the session and returns it
    ''' converted to a string.
    ''' </summary>
    Public Function GetChartDate() As String

        'To pick application settings from webconfig
        Dim _appSettings As New AppSettings
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _oleDbConnection As New OleDb.OleDbConnection
        Dim _Query As String = ""
        Dim _result As String = ""
        Try

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString

            _oleDbConnection.Open()

            _oleDbCommand.Connection = _oleDbConnection

            _Query = " select  opd_wdate  from VW_OPPARAM where MH_CODE=?"
            _oleDbCommand.CommandText = _Query
            ' Session("HoCode") must be set before this call. CStr of a missing session entry
            ' gives Nothing, which AddParameter binds as NULL, so no row matches and the method
            ' returns Nothing.
            AddParameter(_oleDbCommand, CStr(System.Web.HttpContext.Current.Session("HoCode")))

            _result = _oleDbCommand.ExecuteScalar

            Return _result

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Saves a requisition inside one transaction. A mode of "S" inserts, "E" updates and "D"
    ''' cancels. Returns True after commit, or False after rollback and logging.
    ''' </summary>
    Public Function SaveChartIssue(OPChartIssueDto As OPChartIssueDto, _ApplogDTO As ApplogDto, Optional mode As String = "") As Boolean
        'To pick application settings from webconfig
        Dim _appSettings As New AppSettings
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _oleDbConnection As New OleDb.OleDbConnection
        Dim TRAN As OleDb.OleDbTransaction = Nothing
        Dim _iResult As Integer = 0
        Dim _Query As String = ""
        Dim _Slno As String = ""
        Dim _rrslno As String
        Try

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString

            _oleDbConnection.Open()

            _oleDbCommand.Connection = _oleDbConnection

            ' Every statement below shares this transaction, so the requisition change and its
            ' APPLOG row are committed or rolled back together.
            TRAN = _oleDbConnection.BeginTransaction
            _oleDbCommand.Transaction = TRAN
            ' Any mode other than "S", "E" or "D", including the default "", runs no statement,
            ' commits the empty transaction and returns True.
            If mode = "S" Then

                With OPChartIssueDto
                    ' GetSlno opens its own connection, so this read is outside TRAN. If it fails
                    ' and returns Nothing, the Remove call below throws, and the catch rolls back
                    ' and returns False.
                    _rrslno = GetSlno(.RRCMHCODE, Date.Now.Year)
                    Dim PTN As New PatientDAL
                    ' The serial passes through PatientNumberConvert with an empty second argument
                    ' before its first four characters are cut.
                    _rrslno = PTN.PatientNumberConvert(_rrslno, "")
                    ' Rebuilds the serial as hospital code, two-digit year, then the converted
                    ' number minus its first four characters. For example, a converted
                    ' "ABCD000042", a year whose last two digits are 31 and a code "H1" give
                    ' "H131000042". A converted value shorter than four characters makes Remove
                    ' throw, which triggers the rollback.
                    _rrslno = _rrslno.Remove(0, 4)
                    _rrslno = _rrslno.Insert(0, Date.Now.Year.ToString.Substring(2))
                    _rrslno = _rrslno.Insert(0, .RRCMHCODE)
                    ' The built serial is written back into the DTO, so the caller can read RRSLNO
                    ' after the save.
                    .RRSLNO = _rrslno
                    _Query = " INSERT INTO ""RECORDREQUISITION"" ( ""PT_NO"", ""RRC_DESC"", ""RRC_CANCEL"", ""US_CODE"", ""RRD_DATE"", ""RR_SLNO"", ""RRC_REQBY"",""RRC_CHATOUTSTATUS"", ""OU_CODE"",  "
                    ' RRC_CANCEL starts as NULL, and cancelling later sets it to 'C'. RRDDATE must
                    ' be text matching 'dd/mm/yyyy hh12:mi:ss AM', or to_date fails and the insert
                    ' is rolled back.
                    _Query = _Query & """RRC_TAKEN"", ""RRC_MHCODE"" ) VALUES ( ?, ?, NULL,?,to_date(?,'dd/mm/yyyy hh12:mi:ss AM'), ?, ?, ?, ?, ?, ? ) "
                    _oleDbCommand.CommandText = _Query
                    ' The same command object is reused for each statement, so old parameters must
                    ' be cleared or they would shift the positional binding.
                    _oleDbCommand.Parameters.Clear()
                    AddParameter(_oleDbCommand, .PTNO)
                    AddParameter(_oleDbCommand, .RRCDESC)
                    AddParameter(_oleDbCommand, .USCODE)
                    AddParameter(_oleDbCommand, .RRDDATE)
                    AddParameter(_oleDbCommand, .RRSLNO)
                    AddParameter(_oleDbCommand, .RRCREQBY)
                    AddParameter(_oleDbCommand, .RRCCHATOUTSTATUS)
                    AddParameter(_oleDbCommand, .OUCODE)
                    AddParameter(_oleDbCommand, .RRCTAKEN)
                    AddParameter(_oleDbCommand, .RRCMHCODE)
                    _oleDbCommand.ExecuteNonQuery()

                End With
            ElseIf mode = "E" Then
                With OPChartIssueDto
                    ' Edit changes only the description, requester, chart-out status, outlet and
                    ' taken fields. PT_NO, dates and the serial itself stay as they were.
                    _Query = " UPDATE ""RECORDREQUISITION"" SET ""RRC_DESC"" = ?, ""RRC_REQBY"" = ?, ""RRC_CHATOUTSTATUS"" = ?, "
                    _Query = _Query & " ""OU_CODE"" = ?, ""RRC_TAKEN"" = ? WHERE ""RR_SLNO"" = ?  "
                    _oleDbCommand.CommandText = _Query
                    _oleDbCommand.Parameters.Clear()
                    AddParameter(_oleDbCommand, .RRCDESC)
                    AddParameter(_oleDbCommand, .RRCREQBY)
                    AddParameter(_oleDbCommand, .RRCCHATOUTSTATUS)
                    AddParameter(_oleDbCommand, .OUCODE)
                    AddParameter(_oleDbCommand, .RRCTAKEN)
                    ' RRSLNO is bound last because its placeholder is in the WHERE clause after
                    ' the SET list.
                    AddParameter(_oleDbCommand, .RRSLNO)
                    _iResult = _oleDbCommand.ExecuteNonQuery()

                End With
                ' The audit row is written only when exactly one requisition was updated. If no
                ' row matched the serial, the method still commits and returns True, but with no
                ' APPLOG entry.
                If _iResult = 1 Then
                    With _ApplogDTO
                        _Query = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        _Query = _Query & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                        ' APD_DATE takes the database's SYSDATE, while APD_DOCDATE comes from the
                        ' DTO.
                        _Query = _Query & ", apc_mhcode  ) VALUES ( ? , SYSDATE ,  "
                        _Query = _Query & "? ,to_date( ?,'dd/mm/yyyy hh12:mi:ss AM'), ? , ? , ? , ? ,  "
                        _Query = _Query & "? , ? ,  ? , ?  )  "
                        _oleDbCommand.CommandText = _Query
                        _oleDbCommand.Parameters.Clear()
                        AddParameter(_oleDbCommand, .APC_MODULE)
                        AddParameter(_oleDbCommand, .APC_DOCNO)
                        ' CStr of APD_DOCDATE must produce text in the to_date mask 'dd/mm/yyyy
                        ' hh12:mi:ss AM'. Otherwise the statement throws and the whole save is
                        ' rolled back.
                        AddParameter(_oleDbCommand, CStr(.APD_DOCDATE))
                        AddParameter(_oleDbCommand, .APC_TYPE)
                        AddParameter(_oleDbCommand, .APC_BEFORE)
                        AddParameter(_oleDbCommand, .APC_ACTION)
                        AddParameter(_oleDbCommand, .APC_AFTER)
                        AddParameter(_oleDbCommand, .PT_NO)
                        AddParameter(_oleDbCommand, .US_CODE)
                        AddParameter(_oleDbCommand, .CREATED_US_CODE)
                        AddParameter(_oleDbCommand, .apc_mhcode)
                        _oleDbCommand.ExecuteNonQuery()
                    End With
                End If
            ElseIf mode = "D" Then
                With OPChartIssueDto
                    ' Cancelling only marks RRC_CANCEL as 'C' and deletes nothing, so cancelled
                    ' rows still appear in ChartIssueDetails and SearchchartIssue.
                    _Query = " UPDATE ""RECORDREQUISITION"" SET ""RRC_CANCEL"" = 'C' WHERE ""RR_SLNO"" = ?  "
                    _oleDbCommand.CommandText = _Query
                    _oleDbCommand.Parameters.Clear()
                    AddParameter(_oleDbCommand, .RRSLNO)
                    _iResult = _oleDbCommand.ExecuteNonQuery()

                End With
                ' As in the edit branch, the APPLOG insert runs only when exactly one row was
                ' marked cancelled.
                If _iResult = 1 Then
                    With _ApplogDTO
                        _Query = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        _Query = _Query & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                        _Query = _Query & ", apc_mhcode  ) VALUES ( ? , SYSDATE ,  "
                        _Query = _Query & "? ,to_date( ?,'dd/mm/yyyy hh12:mi:ss AM'), ? , ? , ? , ? ,  "
                        _Query = _Query & "? , ? ,  ? , ?  )  "
                        _oleDbCommand.CommandText = _Query
                        _oleDbCommand.Parameters.Clear()
                        AddParameter(_oleDbCommand, .APC_MODULE)
                        AddParameter(_oleDbCommand, .APC_DOCNO)
                        AddParameter(_oleDbCommand, CStr(.APD_DOCDATE))
                        AddParameter(_oleDbCommand, .APC_TYPE)
                        AddParameter(_oleDbCommand, .APC_BEFORE)
                        AddParameter(_oleDbCommand, .APC_ACTION)
                        AddParameter(_oleDbCommand, .APC_AFTER)
                        AddParameter(_oleDbCommand, .PT_NO)
                        AddParameter(_oleDbCommand, .US_CODE)
                        AddParameter(_oleDbCommand, .CREATED_US_CODE)
                        AddParameter(_oleDbCommand, .apc_mhcode)
                        _oleDbCommand.ExecuteNonQuery()
                    End With
                End If
            End If

            ' The commit is reached only if every statement in the chosen branch succeeded. Any
            ' exception jumps to the catch before this line.
            TRAN.Commit()
            _oleDbConnection.Close()

            Return True

        Catch ex As Exception
            ' TRAN is Nothing when the failure happened before BeginTransaction, for example on
            ' Open, so there is nothing to roll back then.
            If TRAN IsNot Nothing Then
                If TRAN IsNot Nothing Then TRAN.Rollback()
            End If
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Despite its name, _Filter is bound as a parameter and compared with RR_SLNO, so it must hold
    ''' one requisition serial, not an SQL condition.
    ''' </summary>
    Public Function ChartIssueDetails(_Filter As String) As DataTable

        'To pick application settings from webconfig
        Dim _appSettings As New AppSettings
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _oleDbConnection As New OleDb.OleDbConnection
        Dim _Query As String = ""
        Dim _dt As New DataTable

        Try

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString

            _oleDbConnection.Open()

            _oleDbCommand.Connection = _oleDbConnection

            _Query = "  SELECT  RECORDREQUISITION.PT_NO,RECORDREQUISITION.RRC_DESC,RECORDREQUISITION.RRC_CANCEL,RECORDREQUISITION.US_CODE,RECORDREQUISITION.RRD_DATE,  "
            _Query = _Query & "RECORDREQUISITION.RR_SLNO  ,PATIENT.PTC_PTNAME,PATIENT.PTC_LOADD1,PATIENT.PTC_LOADD2, PATIENT.PTC_LOADD3,PATIENT.PTC_LOADD4,PATIENT.PTC_LOPIN,"
            _Query = _Query & "   PATIENT.PTC_MOBILE, SALUTATION.SAC_ALIAS, PATIENT.PTN_YEARAGE, PATIENT.PTN_MONTHAGe, PATIENT.PTN_dayAGe,RRC_REQBY , RRC_chatoutstatus, "
            _Query = _Query & "   RRD_CHARTOUTDT, RECORDREQUISITION.OU_CODE ,  RRC_TAKEN      ,RECORDREQUISITION.RRC_MHCODE,OUTLET.OUC_DESC   "
            _Query = _Query & "    FROM PATIENT,SALUTATION, RECORDREQUISITION ,outlet    "
            ' All four tables are inner-joined, so a requisition whose patient, salutation or
            ' outlet row is missing is left out and the result is an empty table.
            _Query = _Query & "   WHERE   SALUTATION.SA_CODE = PATIENT.SA_CODE and OUTLET.OU_CODE =RECORDREQUISITION.OU_CODE   and RECORDREQUISITION.PT_NO =PATIENT.PT_NO and RECORDREQUISITION.RR_SLNO = ?"

            _oleDbCommand.CommandText = _Query
            AddParameter(_oleDbCommand, _Filter)

            Using _reader As OleDb.OleDbDataReader = _oleDbCommand.ExecuteReader()
                _dt.Load(_reader)
            End Using

            Return _dt

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists requisitions with patient name and salutation alias, narrowed by a caller-supplied SQL
    ''' condition and sorted by requisition date, then patient number.
    ''' </summary>
    Public Function SearchchartIssue(_Filter As String) As DataTable

        'To pick application settings from webconfig
        Dim _appSettings As New AppSettings
        Dim _oleDbCommand As New OleDb.OleDbCommand
        Dim _oleDbConnection As New OleDb.OleDbConnection
        Dim _Query As String = ""
        Dim _dt As New DataTable

        Try

            _oleDbConnection.ConnectionString = _appSettings.GetConnectionString

            _oleDbConnection.Open()

            _oleDbCommand.Connection = _oleDbConnection

            _Query = " SELECT  PATIENT.PT_NO ,  PATIENT.PTC_PTNAME , SALUTATION.SAC_ALIAS ,    RECORDREQUISITION.RRC_DESC  , RECORDREQUISITION. RRD_DATE  ,  "
            _Query = _Query & "RECORDREQUISITION. RR_SLNO      FROM PATIENT , SALUTATION  ,RECORDREQUISITION  WHERE  RECORDREQUISITION.PT_NO= PATIENT.PT_NO  AND  "
            _Query = _Query & "  ( SALUTATION.SA_CODE = PATIENT.SA_CODE )  and  "
            ' _Filter is inserted as raw SQL after "and", so it must be a complete, non-empty
            ' condition. An empty filter breaks the statement, which returns Nothing.
            _Query = _Query & _Filter
            ' ORDER BY comes after the caller's condition, so the filter must not contain its own
            ' ORDER BY clause.
            _Query = _Query & "  ORDER BY RECORDREQUISITION.rrd_date, PATIENT.PT_NO  "
            _oleDbCommand.CommandText = _Query
            Using _reader As OleDb.OleDbDataReader = _oleDbCommand.ExecuteReader()
                _dt.Load(_reader)
            End Using
            Return _dt

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _oleDbConnection.Dispose()
        End Try

    End Function

End Class
