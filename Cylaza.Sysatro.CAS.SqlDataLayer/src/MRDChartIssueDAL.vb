' Reads and writes medical-records chart requisitions in an Oracle database through OleDb. It
' covers outlet, patient, staff and open chart-out lookups, a serial-number generator, and one
' save routine for create, edit and cancel. Each public method opens its own connection from
' AppSettings.GetConnectionString, builds its SQL text by concatenation, and disposes the command
' and connection in Finally, so no connection or state is shared between calls. On an exception
' each method logs through AppSettings.SaveTextToFile and returns Nothing (False for
' SaveChartIssue) rather than rethrowing. SaveChartIssue calls GetSlno for a new RR_SLNO, which
' ChartIssueDetails, edits and cancels later use as the key. GetChartDate and CheckChartin take
' the HoCode value from the ASP.NET session rather than a parameter.
Imports System
Imports System.Collections.generic
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Public Class MRDChartIssueDAL
    ''' <summary>
    ''' Returns the code and description of each outlet whose OUC_STATUS is 'Y'. With
    ''' _MrdDirectChartIssueOnly set, it also returns OUC_DIRECTCHARTISSUEDesc and keeps only
    ''' outlets where that column is not null.
    ''' </summary>
    Public Function GetOutlet(Filter As String, Optional _MrdDirectChartIssueOnly As Boolean = False) As DataTable
        Dim vAppSettings As New AppSettings
        Dim objCommand As OleDbCommand = New OleDbCommand
        Dim objConnection As OleDbConnection = New OleDbConnection
        Dim sSQL As String = ""
        Dim objDataTblOutlet = New DataTable
        Try
            objConnection.ConnectionString = vAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            If _MrdDirectChartIssueOnly = True Then
                sSQL = " select OUTLET.OU_CODE ,OUTLET.OUC_DESC, OUTLET.OUC_DIRECTCHARTISSUEDesc  From outlet "
                ' Filter is appended after "and" as raw SQL, so the caller must pass a complete,
                ' non-empty condition such as "1=1". An empty Filter leaves a dangling "and"; the
                ' query fails, and the Catch logs the error and returns Nothing.
                sSQL += "where OUTLET.OUC_STATUS ='Y' and OUTLET.OUC_DIRECTCHARTISSUEDesc IS NOT NULL and " & Filter
            Else
                sSQL = " select OUTLET.OU_CODE ,OUTLET.OUC_DESC  From outlet "
                sSQL += "where OUTLET.OUC_STATUS ='Y' and " & Filter
            End If
            objCommand.CommandText = sSQL
            ' DataTable.Load takes its columns from the reader, so the table has two columns in
            ' one branch and three in the other.
            Using dr As OleDbDataReader = objCommand.ExecuteReader
                objDataTblOutlet.Load(dr)
            End Using
            Return objDataTblOutlet
        Catch ex As Exception
            ' The log text joins the declaring type name, the method name, the exception message
            ' and the raw URL of the current HTTP request. The full exception object is passed as
            ' well.
            vAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                         ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient row for ptno with address, age parts, mobile, photo file name and path,
    ''' and the salutation alias. The comma join needs a SALUTATION row with the patient's SA_CODE.
    ''' If no row matches, the table is empty, not Nothing.
    ''' </summary>
    Public Function GetPatient(ptno As String, hocode As String) As DataTable
        Dim vAppSettings As New AppSettings
        Dim objCommand As OleDbCommand = New OleDbCommand
        Dim objConnection As OleDbConnection = New OleDbConnection
        Dim sSQL As String = ""
        Dim objDataTblOutlet = New DataTable
        Try
            objConnection.ConnectionString = vAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            sSQL = " select ptc_ptname , pt_no , ptc_loadd1 , ptc_loadd2 , ptc_loadd3 , ptc_loadd4 , ptc_Sex, PTN_YEARAGE , PTN_MONTHAGE ,PTD_DOB, "
            sSQL += " PTN_DAYAGE,PTC_MOBILE , PTC_LOPIN , patient.SA_CODE ,SALUTATION.SAC_ALIAS,PATIENT.PTC_PATIENTIMAGENAME PtPhoto,PATIENT.PTC_PATIENTIMAGEPATH path "
            sSQL += " from patient,salutation  "
            ' Doubling each single quote keeps the patient number inside the quoted SQL literal.
            ' For example, O'B becomes 'O''B'.
            sSQL += " where SALUTATION.SA_CODE =PATIENT.SA_CODE  and  pt_no ='" & Replace(ptno, "'", "''") & "' "
            objCommand.CommandText = sSQL
            Using dr As OleDbDataReader = objCommand.ExecuteReader
                objDataTblOutlet.Load(dr)
            End Using
            Return objDataTblOutlet
        Catch ex As Exception
            vAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                         ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Asks the database function gen_reqslno for the next requisition serial for the given hocode
    ''' and year. SaveChartIssue calls it with the current year.
    ''' </summary>
    Public Function GetSlno(hocode As String, Layear As Integer) As String
        Dim vAppSettings As New AppSettings
        Dim objCommand As OleDbCommand = New OleDbCommand
        Dim objConnection As OleDbConnection = New OleDbConnection
        Dim sSQL As String = ""
        Dim strSlno As String = ""
        Dim objDataTblOutlet = New DataTable
        Try
            objConnection.ConnectionString = vAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            sSQL = "select gen_reqslno(" & Layear & ",'" & Replace(hocode, "'", "''") & "') from dual"
            objCommand.CommandText = sSQL
            ' ExecuteScalar returns an Object, and the assignment converts it to a String.
            strSlno = objCommand.ExecuteScalar
            ' Fallback when the function yields an empty string: hocode, then the last two digits
            ' of today's year (Substring(2) of the four-digit year), then "000001". For hocode H1
            ' and year digits 31, this gives H131000001. The year here comes from today's date,
            ' not from Layear.
            If strSlno = "" Then
                strSlno = hocode & System.DateTime.Today.Year.ToString.Substring(2) + "000001"
            End If
            Return strSlno

        Catch ex As Exception
            vAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                         ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads opd_wdate from VW_OPPARAM for the hospital code held in Session("HoCode") and returns
    ''' it as a string. It needs a live HTTP session. If no row matches, ExecuteScalar returns
    ''' Nothing, and so does this method.
    ''' </summary>
    Public Function GetChartDate() As String
        Dim vAppSettings As New AppSettings
        Dim objCommand As OleDbCommand = New OleDbCommand
        Dim objConnection As OleDbConnection = New OleDbConnection
        Dim sSQL As String = ""
        Dim strSlno As String = ""
        Try
            objConnection.ConnectionString = vAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            sSQL = " select  opd_wdate  from VW_OPPARAM where MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"
            objCommand.CommandText = sSQL
            strSlno = objCommand.ExecuteScalar
            Return strSlno
        Catch ex As Exception
            vAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                         ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes one requisition inside a single transaction, chosen by mode. "S" inserts a new row,
    ''' "E" updates an existing row and logs it, and "D" cancels a row and logs it. Any other mode
    ''' runs no SQL, commits an empty transaction and returns True.
    ''' </summary>
    Public Function SaveChartIssue(OPChartIssueDto As MRDChartIssueDto, _ApplogDTO As ApplogDto, Optional mode As String = "") As Boolean
        Dim vAppSettings As New AppSettings
        Dim objCommand As OleDbCommand = New OleDbCommand
        Dim objConnection As OleDbConnection = New OleDbConnection
        ' Left unassigned until BeginTransaction, so the Catch can tell whether a transaction
        ' exists before it tries a rollback.
        Dim objTransaction As OleDb.OleDbTransaction
        Dim _Slno As String = ""
        Dim sSQL As String = ""
        Dim insertid As String = ""
        Dim Success As Integer = 0
        Try
            objConnection.ConnectionString = vAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' Every statement below runs on this one command, which is enlisted in the
            ' transaction. The requisition write and its APPLOG row therefore commit or roll back
            ' together.
            objTransaction = objConnection.BeginTransaction
            objCommand.Transaction = objTransaction
            If mode = "S" Then
                With OPChartIssueDto
                    ' GetSlno opens its own connection, so the serial is fetched outside this
                    ' transaction. The serial is written back into the DTO's RRSLNO, which lets
                    ' the caller read the new key after the save.
                    _Slno = GetSlno(.RRCMHCODE, System.DateTime.Now.Year)
                    .RRSLNO = _Slno
                    ' RRC_CANCEL is inserted as NULL. SearchchartIssue counts a null value as not
                    ' cancelled, so the new row appears in searches. The "S" branch writes no
                    ' APPLOG row.
                    sSQL = " INSERT INTO ""RECORDREQUISITION"" ( ""PT_NO"", ""RRC_DESC"", ""RRC_CANCEL"", ""US_CODE"", ""RRD_DATE"", ""RR_SLNO"", ""RRC_REQBY"",""RRC_CHATOUTSTATUS"", ""OU_CODE"",  "
                    sSQL += """RRC_TAKEN"", ""RRC_MHCODE"" ) VALUES ( '" & Replace(.PTNO, "'", "''") &
                        "', '" & .RRCDESC.Replace("'", "''") &
                        "', NULL,'" & Replace(.USCODE, "'", "''") &
                        "',to_date('" & .RRDDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) &
                        "','dd/MM/yyyy hh24:mi:ss'), '" & Replace(.RRSLNO, "'", "''") &
                        "', '" & .RRCREQBY.Replace("'", "''") &
                        "', '" & Replace(.RRCCHATOUTSTATUS, "'", "''") &
                        "', '" & Replace(.OUCODE, "'", "''") &
                        "', '" & .RRCTAKEN.Replace("'", "''") &
                        "', '" & Replace(.RRCMHCODE, "'", "''") & "' ) "
                    objCommand.CommandText = sSQL
                    objCommand.ExecuteNonQuery()
                End With
            ElseIf mode = "E" Then
                With OPChartIssueDto
                    ' Updates the description, requested-by, chart-out status, outlet and taken
                    ' fields of the row with this RR_SLNO. The patient, user, date and hospital
                    ' code stay as first inserted.
                    sSQL = " UPDATE ""RECORDREQUISITION"" SET ""RRC_DESC"" = '" & .RRCDESC.Replace("'", "''") &
                        "', ""RRC_REQBY"" = '" & .RRCREQBY.Replace("'", "''") &
                        "', ""RRC_CHATOUTSTATUS"" = '" & Replace(.RRCCHATOUTSTATUS, "'", "''") &
                        "', "
                    sSQL += " ""OU_CODE"" = '" & Replace(.OUCODE, "'", "''") &
                        "', ""RRC_TAKEN"" = '" & .RRCTAKEN.Replace("'", "''") &
                        "' WHERE ""RR_SLNO"" = '" & Replace(.RRSLNO, "'", "''") & "'  "
                    objCommand.CommandText = sSQL
                    Success = objCommand.ExecuteNonQuery()

                End With
                ' The audit row is written only when exactly one requisition row was updated. If
                ' zero or several rows match, the update is still committed, with no APPLOG entry.
                If Success = 1 Then
                    With _ApplogDTO
                        sSQL = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        sSQL += "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                        ' APD_DATE takes the database's SYSDATE, while APD_DOCDATE takes the date
                        ' supplied in the DTO.
                        sSQL += ", apc_mhcode  ) VALUES ( '" & Replace(.APC_MODULE, "'", "''") & "' , SYSDATE ,  "
                        sSQL += "'" & Replace(.APC_DOCNO, "'", "''") & "' ,to_date('" & .APD_DOCDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), '" & Replace(.APC_TYPE, "'", "''") & "' , '" & .APC_BEFORE.Replace("'", "''") & "' , '" & .APC_ACTION.Replace("'", "''") & "' , '" & .APC_AFTER.Replace("'", "''") & "' ,  "
                        sSQL += "'" & Replace(.PT_NO, "'", "''") & "' , '" & Replace(.US_CODE, "'", "''") & "' ,  '" & Replace(.CREATED_US_CODE, "'", "''") & "' , '" & Replace(.apc_mhcode, "'", "''") & "'  )  "
                        objCommand.CommandText = sSQL
                        objCommand.ExecuteNonQuery()
                    End With
                End If
            ElseIf mode = "D" Then
                With OPChartIssueDto
                    ' Cancelling only sets RRC_CANCEL to 'C'; the row stays in the table.
                    ' SearchchartIssue then excludes it.
                    sSQL = " UPDATE ""RECORDREQUISITION"" SET ""RRC_CANCEL"" = 'C' WHERE ""RR_SLNO"" = '" & Replace(.RRSLNO, "'", "''") & "'  "
                    objCommand.CommandText = sSQL
                    Success = objCommand.ExecuteNonQuery()
                End With
                ' As in the edit branch, the audit row is written only when exactly one row was
                ' cancelled.
                If Success = 1 Then
                        With _ApplogDTO
                            sSQL = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                            sSQL += "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                            sSQL += ", apc_mhcode  ) VALUES ( '" & Replace(.APC_MODULE, "'", "''") & "' , SYSDATE ,  "
                            sSQL += "'" & Replace(.APC_DOCNO, "'", "''") & "' ,to_date('" & .APD_DOCDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), '" & Replace(.APC_TYPE, "'", "''") & "' , '" & .APC_BEFORE.Replace("'", "''") & "' , '" & .APC_ACTION.Replace("'", "''") & "' , '" & .APC_AFTER.Replace("'", "''") & "' ,  "
                            sSQL += "'" & Replace(.PT_NO, "'", "''") & "' , '" & Replace(.US_CODE, "'", "''") & "' ,  '" & Replace(.CREATED_US_CODE, "'", "''") & "' , '" & Replace(.apc_mhcode, "'", "''") & "'  )  "
                            objCommand.CommandText = sSQL
                            objCommand.ExecuteNonQuery()
                        End With
                    End If
                End If
            ' Reached only when every statement succeeded. Any exception skips the commit and goes
            ' to the rollback in the Catch.
            objTransaction.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            ' The guard covers failures before BeginTransaction ran, such as a failed Open, where
            ' there is nothing to roll back.
            If objTransaction IsNot Nothing Then objTransaction.Rollback()
            vAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                       ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Despite its name, _Filter is a single RR_SLNO value, quoted into the WHERE clause, not a SQL
    ''' condition. The result joins the requisition with its patient, salutation and outlet. A
    ''' requisition missing any of those joined rows is not returned.
    ''' </summary>
    Public Function ChartIssueDetails(_Filter As String) As DataTable
        Dim vAppSettings As New AppSettings
        Dim objCommand As OleDbCommand = New OleDbCommand
        Dim objConnection As OleDbConnection = New OleDbConnection
        Dim ssql As String = ""
        Dim objDataChartIssue As New DataTable
        Try
            objConnection.ConnectionString = vAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            ssql = "  SELECT  RECORDREQUISITION.PT_NO,RECORDREQUISITION.RRC_DESC,RECORDREQUISITION.RRC_CANCEL,RECORDREQUISITION.US_CODE,RECORDREQUISITION.RRD_DATE,  "
            ssql += "RECORDREQUISITION.RR_SLNO  ,PATIENT.PTC_PTNAME,PATIENT.PTC_LOADD1,PATIENT.PTC_LOADD2, PATIENT.PTC_LOADD3,PATIENT.PTC_LOADD4,PATIENT.PTC_LOPIN,"
            ssql += "   PATIENT.PTC_MOBILE, SALUTATION.SAC_ALIAS, PATIENT.PTN_YEARAGE, PATIENT.PTN_MONTHAGe, PATIENT.PTN_dayAGe,RRC_REQBY , RRC_chatoutstatus, "
            ssql += "   RRD_CHARTOUTDT, RECORDREQUISITION.OU_CODE ,  RRC_TAKEN      ,RECORDREQUISITION.RRC_MHCODE,OUTLET.OUC_DESC   "
            ssql += "    FROM PATIENT,SALUTATION, RECORDREQUISITION ,outlet    "
            ssql += "   WHERE   SALUTATION.SA_CODE = PATIENT.SA_CODE and OUTLET.OU_CODE =RECORDREQUISITION.OU_CODE   and RECORDREQUISITION.PT_NO =PATIENT.PT_NO and RECORDREQUISITION.RR_SLNO = '" & Replace(_Filter, "'", "''") & "'"
            objCommand.CommandText = ssql
            Using dr As OleDbDataReader = objCommand.ExecuteReader
                    objDataChartIssue.Load(dr)
                End Using
            Return objDataChartIssue
        Catch ex As Exception
            vAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                         ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists requisitions that are not cancelled (RRC_CANCEL null or not 'C') with patient number,
    ''' name and salutation alias. The caller's SQL condition is added after the final "and".
    ''' </summary>
    Public Function SearchchartIssue(_Filter As String) As DataTable
        Dim vAppSettings As New AppSettings
        Dim objCommand As OleDbCommand = New OleDbCommand
        Dim objConnection As OleDbConnection = New OleDbConnection
        Dim ssql As String = ""
        Dim objDataOPBookingStatus As New DataTable
        Try
            objConnection.ConnectionString = vAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' RRD_DATES is the date as dd/MM/yyyy text for display. The raw RRD_DATE column is
            ' also returned.
            ssql = " SELECT  PATIENT.PT_NO ,  initcap(PATIENT.PTC_PTNAME) PTC_PTNAME, SALUTATION.SAC_ALIAS ,    RECORDREQUISITION.RRC_DESC  , to_char(RECORDREQUISITION. RRD_DATE,'dd/MM/yyyy') RRD_DATES  ,RECORDREQUISITION. RRD_DATE,  "
            ssql += "RECORDREQUISITION. RR_SLNO      FROM PATIENT , SALUTATION  ,RECORDREQUISITION  WHERE  RECORDREQUISITION.PT_NO= PATIENT.PT_NO  AND  "
            ssql += "  ( SALUTATION.SA_CODE = PATIENT.SA_CODE )  and  "
            ssql += " (RECORDREQUISITION.RRC_CANCEL <> 'C' OR RECORDREQUISITION.RRC_CANCEL is null)  and "
            ' _Filter is inserted as raw SQL and must be a non-empty condition, or the "and"
            ' before it leaves the statement invalid.
            ssql += _Filter
            ' Newest requests come first; requests with the same date are ordered by patient
            ' number.
            ssql += "  ORDER BY RECORDREQUISITION.rrd_date desc, PATIENT.PT_NO  "
            objCommand.CommandText = ssql
            Using dr As OleDbDataReader = objCommand.ExecuteReader
                objDataOPBookingStatus.Load(dr)
            End Using
            Return objDataOPBookingStatus
        Catch ex As Exception
            vAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                         ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns CHARTOUT rows for the patient with no CHD_IN value, limited to the hospital code in
    ''' Session("HoCode"). An empty table means no such row exists.
    ''' </summary>
    Public Function CheckChartin(pt_no As String) As DataTable
        Dim vAppSettings As New AppSettings
        Dim objCommand As OleDbCommand = New OleDbCommand
        Dim objConnection As OleDbConnection = New OleDbConnection
        Dim ssql As String = ""
        Dim objchartin As New DataTable
        Try
            objConnection.ConnectionString = vAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection

            ssql = "  SELECT CHARTOUT.CHD_OUT,CHARTOUT.VSC_SLNO,CHARTOUT.CHC_TYPE,CHARTOUT.PT_NO, "
            ssql += "CHARTOUT.CHD_IN, CHARTOUT.CHC_SLNO, CHARTOUT.US_CODE, CHARTOUT.DO_CODE, CHARTOUT.CHC_MHCODE "
            ssql += "FROM CHARTOUT  WHERE CHARTOUT.PT_NO = '" & Replace(pt_no, "'", "''") & "'" &
                    "  AND   chartout.chd_in is null  and  CHARTOUT.CHC_MHCODE = '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "

            objCommand.CommandText = ssql
            Using dr As OleDbDataReader = objCommand.ExecuteReader
                objchartin.Load(dr)
            End Using
            Return objchartin
        Catch ex As Exception
            vAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                         ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active users (usc_status 'Y') flagged with usc_dispDirectchartissue 'Y', sorted by
    ''' login name. Filter is appended after " AND " as raw SQL and must be a non-empty condition.
    ''' </summary>
    Public Function GetMRDStaff(Filter As String) As DataTable
        Dim vAppSettings As New AppSettings
        Dim objCommand As OleDbCommand = New OleDbCommand
        Dim objConnection As OleDbConnection = New OleDbConnection
        Dim sSQL As String = ""
        Dim objDataTbl = New DataTable
        Try
            objConnection.ConnectionString = vAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            ' DECODE returns USC_NAME when USC_REALNAME is null, so the display column is filled
            ' for every returned user.
            sSQL = "SELECT  DECODE(USC_REALNAME,NULL,USC_NAME,USC_REALNAME) USC_REALNAME, USC_NAME, US_CODE"
            sSQL += " FROM USERS "
            sSQL += " WHERE usc_dispDirectchartissue='Y' and usc_status='Y'"
            sSQL += " AND " & Filter
            sSQL += " ORDER BY USC_NAME"
            objCommand.CommandText = sSQL
            Using dr As OleDbDataReader = objCommand.ExecuteReader
                objDataTbl.Load(dr)
            End Using
            Return objDataTbl
        Catch ex As Exception
            vAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " &
                                         ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
End Class
