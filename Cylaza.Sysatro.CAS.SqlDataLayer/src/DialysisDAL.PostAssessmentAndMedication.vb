' Reads and writes one dialysis visit's post-dialysis assessment, the dialysers used on that
' visit, the visit's end time and which of its medicines were given, all keyed by the visit serial
' DV_SLNO. Each public method opens its own OLE DB connection using the connection string from
' AppSettings. The write methods wrap their statements in one transaction, committed on success
' and rolled back on any exception. Failures never reach the caller: they are written to the
' AppSettings log and returned as False or Nothing. Statements mix positional ? parameters, which
' bind strictly in the order they are added, with numeric and date values written straight into
' the SQL text.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Utility
Imports System.IO
Imports System.Math
Imports System.Data.Common
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.DataLayer
Imports System.Data.OleDb

Partial Public Class DialysisDAL

#Region "DisableDialyserReuse"
    ''' <summary>
    ''' Writes the assessment row and then applies the dialyser list, all in one transaction, so
    ''' either everything is stored or nothing is. _Mode "N" inserts a new HD_POSTASSESSMENT row and
    ''' "E" updates the row whose DV_SLNO matches. Any other value leaves the assessment table alone
    ''' but still processes the dialyser list. Returns True after commit and False after a rollback.
    ''' </summary>
    Public Function SaveUpdateHDPostAssessment(ByVal _HDpostAssDTO As HDPostAssessment, ByVal _Mode As Char, ByVal ListDialiserUsageDTO As List(Of DialyserUsageDTO)) As Boolean
        Dim _AppSettings As New AppSettings
        ' These are the class-level command and connection fields, not locals. They are replaced
        ' here and disposed in Finally, so after the call they hold disposed objects.
        _OleDbCommand = New OleDbCommand
        _OleConn = New OleDbConnection
        ' This stays Nothing until BeginTransaction succeeds, which is how Catch tells whether
        ' there is anything to roll back.
        Dim _OleDbTransaction As OleDbTransaction
        Dim _RowsAffected As Long = 0
        Dim _Sql As String = ""
        Dim _Reuse As String = "N"
        Try
            With _OleDbCommand
                _OleConn.ConnectionString = _AppSettings.GetConnectionString()
                _OleConn.Open()
                .Connection = _OleConn

                ' Every statement below, including the table lock, runs on this one transaction,
                ' which ends with Commit at the bottom or Rollback in Catch.
                _OleDbTransaction = _OleConn.BeginTransaction()
                .Transaction = _OleDbTransaction

                ' _Mode is compared as a Char, so only the exact uppercase letters N and E select
                ' a branch.
                If _Mode = "N" Then
                    With _HDpostAssDTO
                        _Sql = " INSERT INTO HD_POSTASSESSMENT ( "
                        _Sql += "DV_SLNO,HPN_LDPREWGT,HPN_LDPOSTWGT,"
                        _Sql += "HPN_LDSBP,HPN_LDDBP,HPN_STSBP,HPN_STDBP,HPN_SISBP,HPN_SIDBP,HPN_TEMPRATURE,"
                        _Sql += "HPN_PULSE,HPN_RESPIRATION,HPC_FINALSTATUS,HPC_NURSINGNOTES,HPC_UFTAKEN, "
                        _Sql += "HPC_AVCANNULATEDBY,HPC_DZREPROCESSEDBY,HPC_BLEEDFLUIDLOSS, "
                        _Sql += "HPN_HEPARINQTY,HPN_EPO,HPN_IRON,HPC_AVFNEEDLEREMOVEDBY,HPC_CATHETERDRESSINGBY,HPC_TRANSFUSIONDETAILS,HPC_URINEOUTPUTDETAILS,DO_CODE,"
                        _Sql += " HPN_PREUREA,HPN_POSTUREA,HPN_URR)"
                        _Sql += "VALUES (  "
                        ' Numeric vitals and doses are concatenated into the text as literals,
                        ' while each ? is filled in order from the parameter list below. The 15
                        ' placeholders here must line up one for one with the 15 parameters added
                        ' after CommandText is set.
                        _Sql += "?," & .PreWeight & "," & .PostWeight & ","
                        _Sql += "  " & .SBP & "," & .DBP & "," & .StSBP & "," & .StDBP & "," & .SiSBP & "," & .SiDBP & "," & .Temprature & ","
                        _Sql += "  " & .Pulse & "," & .Respiration & ",?,?,?,  "
                        _Sql += "?,?,?, "
                        _Sql += "  " & .HeparinQty & "," & .Epo & "," & .Iron & ",?,?,?,?,?, "
                        _Sql += "?,?, ?)  "

                        _OleDbCommand.CommandText = _Sql
                        ' Text values that may be Nothing are sent as empty strings through If(x,
                        ' ""), while the fields read with .Trim are trimmed before binding.
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.DvSlno, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.FinalStatus, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.NurseNotes, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.UFtaken, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.AVCannulatedby, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.DialProcessedBy, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.BleedFluidLosss, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .AVFRemovedBy.Trim
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .CatheterDoneBy.Trim

                        ' This parameter is built as a standalone OleDbParameter instead of
                        ' through Add(...).Value, but it still takes its place in the same ordered
                        ' list, tenth of fifteen.
                        Dim _OleDbParameter As New OleDbParameter("?", OleDbType.VarChar)
                        _OleDbParameter.Value = .BloodTransfusionDetails.Trim
                        _OleDbCommand.Parameters.Add(_OleDbParameter)

                        Dim _OleDbParameter1 As New OleDbParameter("?", OleDbType.VarChar)
                        _OleDbParameter1.Value = .UrineOutputDetails.Trim
                        _OleDbCommand.Parameters.Add(_OleDbParameter1)

                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .ProcedureDoneByDOCode.Trim
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.PreUrea, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.PostUrea, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.UrrPer, "")

                        _OleDbCommand.ExecuteNonQuery()

                    End With
                ElseIf _Mode = "E" Then
                    With _HDpostAssDTO
                        ' This sets the same columns as the insert except DV_SLNO, which moves to
                        ' the WHERE clause. Its parameter is therefore added last, as the
                        ' fifteenth.
                        _Sql = " UPDATE HD_POSTASSESSMENT "
                        _Sql += "SET    "
                        _Sql += "  HPN_LDPREWGT      =" & .PreWeight & "  ,         "
                        _Sql += "  HPN_LDPOSTWGT     =" & .PostWeight & "  ,         "
                        _Sql += "  HPN_LDSBP         =" & .SBP & "  ,         "
                        _Sql += "  HPN_LDDBP         =" & .DBP & "  ,         "
                        _Sql += "  HPN_STSBP         =" & .StSBP & "  ,         "
                        _Sql += "  HPN_STDBP         =" & .StDBP & "  ,         "
                        _Sql += "  HPN_SISBP         =" & .SiSBP & "  ,         "
                        _Sql += "  HPN_SIDBP         =" & .SiDBP & "  ,         "
                        _Sql += "  HPN_TEMPRATURE    =" & .Temprature & "  ,         "
                        _Sql += "  HPN_PULSE         =" & .Pulse & "  ,         "
                        _Sql += "  HPN_RESPIRATION   =" & .Respiration & ",           "
                        _Sql += "  HPC_FINALSTATUS   =?,           "
                        _Sql += "  HPC_NURSINGNOTES = ?, "
                        _Sql += "  HPC_UFTAKEN = ?,"
                        _Sql += "  HPC_AVCANNULATEDBY = ?,"
                        _Sql += "  HPC_DZREPROCESSEDBY = ?,"
                        _Sql += "  HPC_BLEEDFLUIDLOSS = ?,"
                        _Sql += "  HPN_HEPARINQTY = " & .HeparinQty & ","
                        _Sql += "  HPN_EPO = " & .Epo & ","
                        _Sql += "  HPN_IRON = " & .Iron & " ,"
                        _Sql += "  HPC_AVFNEEDLEREMOVEDBY=?,"
                        _Sql += "  HPC_CATHETERDRESSINGBY=?,"
                        _Sql += " HPC_TRANSFUSIONDETAILS = ? ,"
                        _Sql += "   HPC_URINEOUTPUTDETAILS=? ,"
                        _Sql += "  DO_CODE=?,"
                        _Sql += "  HPN_PREUREA=?,"
                        _Sql += "  HPN_POSTUREA=?,"
                        _Sql += "  HPN_URR=?"
                        _Sql += " WHERE  DV_SLNO    =  ?"
                        _OleDbCommand.CommandText = _Sql
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.FinalStatus, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.NurseNotes, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.UFtaken, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.AVCannulatedby, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.DialProcessedBy, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(.BleedFluidLosss, "")
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .AVFRemovedBy.Trim
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .CatheterDoneBy.Trim

                        Dim _OleDbParameter As New OleDbParameter("?", OleDbType.VarChar)
                        _OleDbParameter.Value = .BloodTransfusionDetails.Trim
                        _OleDbCommand.Parameters.Add(_OleDbParameter)

                        Dim _OleDbParameter1 As New OleDbParameter("?", OleDbType.VarChar)
                        _OleDbParameter1.Value = .UrineOutputDetails.Trim
                        _OleDbCommand.Parameters.Add(_OleDbParameter1)

                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .ProcedureDoneByDOCode.Trim
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .PreUrea.Trim
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .PostUrea.Trim
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .UrrPer.Trim
                        _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .DvSlno.Trim
                        _OleDbCommand.ExecuteNonQuery()

                    End With

                End If

                ' Each dialyser item takes one of three paths based on its flags. An item not yet
                ' Saved is inserted with a fresh DU_SLNO, a Saved item not Removed is updated in
                ' place, and a Saved and Removed item is deleted. Removed is only checked once
                ' Saved is True.
                For Each li As DialyserUsageDTO In ListDialiserUsageDTO
                    With li
                        If Not .Saved Then
                            ' This reads the next number inside the same transaction, so rows
                            ' inserted earlier in this loop are counted. With a current
                            ' maximum of 41, two new dialysers get 42 and 43. An empty table
                            ' gives 1 through nvl.
                            ' The table lock is held until commit or rollback, so no other
                            ' session can read the same maximum meanwhile.
                            _OleDbCommand.Parameters.Clear()
                            _OleDbCommand.CommandText = "LOCK TABLE HD_DIALYSERUSAGE IN EXCLUSIVE MODE"
                            _OleDbCommand.ExecuteNonQuery()
                            _Sql = "select  nvl(max(HD_DIALYSERUSAGE.DU_SLNO),0)+1 from HD_DIALYSERUSAGE "
                            _OleDbCommand.CommandText = _Sql
                            ' The new number is stored on the DTO itself, so the caller's list
                            ' holds the assigned DU_SLNO afterwards. The value stays on the DTO
                            ' even if a later statement fails and the transaction is rolled back.
                            .DU_SLNO = CInt(_OleDbCommand.ExecuteScalar())

                            _Sql = " INSERT INTO HD_DIALYSERUSAGE (DB_CODE,DT_CODE, "
                            _Sql += "                              DU_SLNO, "
                            _Sql += "                              DUC_DIALYSERID, "
                            _Sql += "                              DUD_DATE, "
                            _Sql += "                              DUN_FBV, "
                            _Sql += "                              DUN_BLOODTUBINGS, "
                            _Sql += "                              DUN_VOLPERCENTAGE, "
                            _Sql += "                              DV_SLNO, "
                            _Sql += "                              PT_NO, "
                            _Sql += "                              US_CODE)             values("
                            _Sql += "                              ?,"
                            _Sql += "                              ?,"
                            ' DU_SLNO goes into the text as a quoted literal of the number just
                            ' read, for example '42', between the DT_CODE and DUC_DIALYSERID
                            ' placeholders. The six parameters below fill DB_CODE, DT_CODE,
                            ' DUC_DIALYSERID, DV_SLNO, PT_NO and US_CODE in that order.
                            _Sql += "                              '" & .DU_SLNO & "',"
                            _Sql += "                              ?,"
                            ' The pattern passed to GetDateString and the to_date mask describe
                            ' the same 12-hour layout with an AM/PM marker. Changing one without
                            ' the other makes to_date misread the text.
                            _Sql += "                              to_date('" & (New ClassDbFunctions).GetDateString(.DUD_DATE, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh:mi:ss AM'),"
                            _Sql += "                              " & .DUN_FBV & ","
                            _Sql += "                              " & .DUN_BLOODTUBINGS & ","
                            _Sql += "                              " & .DUN_VOLPERCENTAGE & ","
                            _Sql += "                              ?,"
                            _Sql += "                              ?,"
                            _Sql += "                              ?"
                            _Sql += ") "
                            _OleDbCommand.CommandText = _Sql
                            ' The command object is shared by every statement in the transaction,
                            ' so its parameter list must be empty before this insert's own six are
                            ' added.
                            _OleDbCommand.Parameters.Clear()
                            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .DB_CODE.Trim
                            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .DT_CODE.Trim
                            Dim _OleDbParameter As New OleDbParameter("?", OleDbType.VarChar)
                            _OleDbParameter.Value = .DUC_DIALYSERID.Trim
                            _OleDbCommand.Parameters.Add(_OleDbParameter)
                            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .DV_SLNO.Trim
                            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .PT_NO.Trim
                            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .US_CODE.Trim
                            _OleDbCommand.ExecuteNonQuery()
                        ElseIf Not .Removed Then
                            ' Updates an existing usage row found by DU_SLNO. Only the two codes,
                            ' dialyser id, date, FBV, volume percentage and user change, so
                            ' DUN_BLOODTUBINGS, DV_SLNO and PT_NO keep their stored values. The
                            ' four parameters bind to DT_CODE, DB_CODE, DUC_DIALYSERID and US_CODE
                            ' in that order; this is the reverse of the insert's DB_CODE, DT_CODE
                            ' order.
                            _Sql = " UPDATE HD_DIALYSERUSAGE "
                            _Sql += "   SET DT_CODE = ?, "
                            _Sql += "       DB_CODE = ?,"
                            _Sql += "       DUC_DIALYSERID = ?, "
                            _Sql += "       DUD_DATE =to_date('" & (New ClassDbFunctions).GetDateString(.DUD_DATE, "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh:mi:ss AM'), "
                            _Sql += "       DUN_FBV = " & .DUN_FBV & ", "
                            _Sql += "       DUN_VOLPERCENTAGE = " & .DUN_VOLPERCENTAGE & ", "
                            _Sql += "       US_CODE = ? "
                            ' DU_SLNO comes from the DTO and is written into the text instead of
                            ' being bound, so it is not counted among the four parameters.
                            _Sql += "       where DU_SLNO=" & .DU_SLNO & " "
                            _OleDbCommand.CommandText = _Sql
                            _OleDbCommand.Parameters.Clear()
                            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .DT_CODE.Trim
                            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .DB_CODE.Trim
                            Dim _OleDbParameter As New OleDbParameter("?", OleDbType.VarChar)
                            _OleDbParameter.Value = .DUC_DIALYSERID.Trim
                            _OleDbCommand.Parameters.Add(_OleDbParameter)
                            _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = .US_CODE.Trim
                            _OleDbCommand.ExecuteNonQuery()
                        Else
                            ' The removed dialyser's row is deleted outright. Deleting zero rows
                            ' is not treated as an error, and the loop carries on.
                            _Sql = " delete from   HD_DIALYSERUSAGE where  DU_SLNO=" & .DU_SLNO & "  "
                            _OleDbCommand.CommandText = _Sql
                            _OleDbCommand.Parameters.Clear()
                            Dim RowsAffect As Integer = _OleDbCommand.ExecuteNonQuery()

                        End If
                    End With
                Next

                ' Commit runs only after the assessment statement and every dialyser statement
                ' have succeeded; the first exception skips straight to Catch.
                _OleDbTransaction.Commit()
                _OleConn.Close()
                Return True

            End With
        Catch ex As Exception
            ' The Nothing check covers failures before BeginTransaction, such as the connection
            ' failing to open, when there is no transaction to roll back.
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            ' The log entry records the class and method names, the exception message and the raw
            ' URL of the current web request, and the exception itself is passed along too. The
            ' caller sees only the False result.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Disposing the connection also closes it on the path where Commit and Close were
            ' never reached.
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the assessment for one visit as a DataTable. It holds one row when DV_SLNO matches,
    ''' an empty table with the column schema when nothing matches, and Nothing after a logged
    ''' failure.
    ''' </summary>
    Public Function GetHDPostAssessmentDT(ByVal _DVSLNO As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleConn As New OleDbConnection
        Dim _Sql As String = ""
        Dim dtHDPostAssessment As New DataTable

        Try
            With _OleDbCommand
                _OleConn.ConnectionString = _AppSettings.GetConnectionString()
                _OleConn.Open()
                .Connection = _OleConn

                _Sql = "SELECT DV_SLNO, HPN_LDPREWGT,"
                _Sql += " HPN_LDPOSTWGT,"
                _Sql += " HPN_LDSBP,"
                _Sql += " HPN_LDDBP,"
                _Sql += " HPN_STSBP,"
                _Sql += " HPN_STDBP,"
                _Sql += " HPN_SISBP,"
                _Sql += " HPN_SIDBP,"
                _Sql += " HPN_TEMPRATURE,"
                _Sql += " HPN_PULSE,"
                _Sql += " HPN_RESPIRATION, "
                _Sql += " HPC_FINALSTATUS,HPC_NURSINGNOTES,HPC_UFTAKEN, "
                _Sql += " HPC_AVCANNULATEDBY,HPC_DZREPROCESSEDBY,HPC_BLEEDFLUIDLOSS, "
                _Sql += " HPN_HEPARINQTY,HPN_EPO,HPN_IRON,HPC_NURSINGNOTES,HPC_AVFNEEDLEREMOVEDBY,"
                _Sql += "HPC_CATHETERDRESSINGBY,HPC_TRANSFUSIONDETAILS,HPC_URINEOUTPUTDETAILS,DO_CODE,"
                ' A correlated subquery adds the doctor's name for DO_CODE through initcap, so a
                ' stored ABC DEF comes back as Abc Def. When no DOCTOR row matches, DOC_NAME is
                ' null.
                _Sql += "(select initcap(DOCTOR.DOC_NAME) from DOCTOR where DOCTOR.DO_CODE=HD_POSTASSESSMENT.DO_CODE) DOC_NAME, "
                _Sql += "HPN_PREUREA,HPN_POSTUREA,HPN_URR "
                _Sql += " FROM HD_POSTASSESSMENT WHERE DV_SLNO=? "
                .CommandText = _Sql
                ' A Nothing key is bound as an empty string instead of as a null parameter.
                .Parameters.Add("?", OleDbType.VarChar).Value = If(_DVSLNO, "")
                ' Load reads the reader to the end, and the Using block closes it before the
                ' connection is closed in Finally.
                Using _OleDbDataReader As OleDbDataReader = .ExecuteReader
                    dtHDPostAssessment.Load(_OleDbDataReader)
                End Using
                Return dtHDPostAssessment
            End With


        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally still runs after the Return inside Try, so the connection is closed and
            ' disposed on both the success and the failure path.
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks one visit complete by setting its status to 'C' and storing the end time and the
    ''' ending staff code, in its own committed transaction. The Integer from ExecuteNonQuery is
    ''' converted to Boolean, so one updated row gives True and no matching visit gives False. The
    ''' empty update is still committed.
    ''' </summary>
    Public Function UpdateDialEndTime(ByVal DV_slno As String, ByVal EndDate As DateTime, ByVal User As String) As Boolean

        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleConn As New OleDbConnection
        Dim _OleDbTransaction As OleDbTransaction
        Dim RowAffect As Boolean = False
        Dim _Sql As String = ""
        Try
            With _OleDbCommand
                _OleConn.ConnectionString = _AppSettings.GetConnectionString()
                _OleConn.Open()
                .Connection = _OleConn
                Dim cn As String = ""

                _OleDbTransaction = _OleConn.BeginTransaction()
                .Transaction = _OleDbTransaction

                ' EndDate is formatted with the invariant culture, so the AM/PM marker is always
                ' AM or PM; for example, 21:15 becomes 09:15:00 PM. The to_date mask reads HH as a
                ' 12-hour hour alongside that marker. The two placeholders take the staff code
                ' first, then the visit key.
                cn = " update dialysisvisit set DVC_STATUS='C', DVD_ENDTIME= to_date('" & EndDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH:MI:SS AM'),DVC_ENDSTAFFCODE=? where DV_SLNO=? "
                _OleDbCommand.CommandText = cn
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = User.Trim
                _OleDbCommand.Parameters.Add("?", OleDbType.VarChar).Value = If(DV_slno, "")
                RowAffect = (_OleDbCommand.ExecuteNonQuery)
                _OleDbTransaction.Commit()
                _OleConn.Close()
                Return RowAffect
            End With
        Catch ex As Exception
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the visit's end time, already formatted by the database as display text, together
    ''' with the staff code that ended the visit. A missing visit gives an empty table, and a
    ''' failure gives Nothing.
    ''' </summary>
    Public Function getDialEndTime(ByVal Dv_Slno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleConn As New OleDbConnection
        Dim _Sql As String = ""
        Dim dtEndTime As New DataTable
        Try
            With _OleDbCommand
                _OleConn.ConnectionString = _AppSettings.GetConnectionString()
                _OleConn.Open()
                .Connection = _OleConn

                ' TO_CHAR renders the end time with a 12-hour clock and an abbreviated month name,
                ' so 14:05 comes back as 02:05 PM instead of as a DateTime value.
                _Sql = "SELECT TO_CHAR(DVD_ENDTIME,'DD-Mon-YYYY HH12:MI AM') EndTime,DVC_ENDSTAFFCODE "
                _Sql += " FROM dialysisvisit WHERE  DV_SLNO=?"
                .CommandText = _Sql
                .Parameters.Add("?", OleDbType.VarChar).Value = If(Dv_Slno, "")
                Using _OleDbDataReader As OleDbDataReader = .ExecuteReader
                    dtEndTime.Load(_OleDbDataReader)
                End Using
                Return dtEndTime
            End With


        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the visit's dialysis_medication rows plus ITC_DESC from meddesc. The
    ''' comma join keeps only medicines whose IT_CODE has a meddesc row, and a visit with no
    ''' medication gives an empty table.
    ''' </summary>
    Public Function getDialMedication(ByVal Dv_Slno As String) As DataTable

        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleConn As New OleDbConnection
        Dim _Sql As String = ""
        Dim dtMeds As New DataTable
        Try
            With _OleDbCommand
                _OleConn.ConnectionString = _AppSettings.GetConnectionString()
                _OleConn.Open()
                .Connection = _OleConn

                _Sql = "select A.*,B.ITC_DESC"
                _Sql += " from dialysis_medication A,meddesc B"
                _Sql += " where A.IT_CODE=B.IT_CODE "
                _Sql += " and DV_SLNO=? "
                .CommandText = _Sql
                ' The key is trimmed before binding, so surrounding spaces in the caller's value
                ' do not stop a match.
                .Parameters.Add("?", OleDbType.VarChar).Value = Dv_Slno.Trim
                Using _OleDbDataReader As OleDbDataReader = .ExecuteReader
                    dtMeds.Load(_OleDbDataReader)
                End Using
                Return dtMeds
            End With


        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleConn.Close()
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks each listed medication as given: DMC_MEDGIVEN becomes 'Y', and the user code and the
    ''' item's given time are stored. All items share one transaction, so a failure on any item
    ''' leaves none of them marked.
    ''' </summary>
    Public Function updateMedicineGiven(ByVal listMedGiv As List(Of DialysisMedication), ByVal user As String) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleConn As New OleDbConnection
        Dim _OleDbTransaction As OleDbTransaction
        Dim RowAffect As Boolean = False
        Try
            With _OleDbCommand
                _OleConn.ConnectionString = _AppSettings.GetConnectionString()
                _OleConn.Open()
                .Connection = _OleConn

                _OleDbTransaction = _OleConn.BeginTransaction()
                .Transaction = _OleDbTransaction
                Dim sql As String = ""
                For Each med As DialysisMedication In listMedGiv
                    sql = " update dialysis_medication set DMC_MEDGIVEN='Y',"
                    sql += " DMC_USERCODE=?,"
                    ' The given time is sent as 12-hour text with an invariant AM/PM marker and
                    ' read back by to_date with a 12-hour mask. The medication serial DMN_SLNO is
                    ' written into the text, and only the user code is a bound parameter.
                    sql += "DMD_MEDGIVENTIME=to_date('" & med.MedGivenTime.ToString("dd/MM/yyyy  hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH:MI:SS AM')"
                    sql += "  where DMN_SLNO=" & med.MediSlNo & " "
                    .CommandText = sql
                    ' The same command is reused for every item, so the previous item's single
                    ' parameter must be cleared before this item's parameter is added.
                    .Parameters.Clear()
                    .Parameters.Add("?", OleDbType.VarChar).Value = user.Trim
                    ' Each pass overwrites RowAffect, so only the last item's result is returned.
                    ' With three items where the last matches no row, the method returns False
                    ' even though the first two were updated and committed. An empty list commits
                    ' nothing and returns False.
                    RowAffect = (.ExecuteNonQuery)
                Next

                _OleDbTransaction.Commit()
                _OleConn.Close()
                Return RowAffect
            End With
        Catch ex As Exception
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
    End Function

#End Region

End Class
