' Reads and deletes operation-note data through OLE DB, with each public method opening its own
' connection from AppSettings and disposing the command and connection in Finally. Deletion clears
' every table keyed by OTNOTE_CODE inside one transaction, while the lookups fill a DataTable from
' a reader. AddInListParameters turns comma-separated code lists into positional ? markers.
' Several queries set the shared sClinicalUser field from AppSettings and put it in front of table
' names. Failures are logged through Config.SaveTextToFile and reported as False or Nothing rather
' than thrown.
Imports Cylaza.Sysatro.CAS.CoreFx.EntityModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Collections.Generic
Imports DateUtils

Imports MW_OperaNote = FentaVo.Mediware.CAS.Core.OperationNotes
Partial Public Class OperationNotesDAL

    ''' <summary>
    ''' Splits a comma-separated list into one OLE DB parameter per item and returns the matching
    ''' marker text for an IN clause. Items are trimmed of spaces and single quotes, so with sName
    ''' DP_CODE the list "'A', 'B'" adds DP_CODE0 = A and DP_CODE1 = B and returns "?,?". OLE DB
    ''' binds by position, not name, so these parameters must be added in the same order their
    ''' markers appear in the final SQL. A null or empty list still yields one empty parameter and a
    ''' single "?".
    ''' </summary>
    Private Function AddInListParameters(ByVal Cmd As OleDbCommand, ByVal sName As String, ByVal sList As String) As String
        Dim sMarkers As New List(Of String)
        For Each sItem As String In If(sList, "").Split(","c)
            Cmd.Parameters.AddWithValue(sName & sMarkers.Count, sItem.Trim().Trim("'"c))
            sMarkers.Add("?")
        Next
        Return String.Join(",", sMarkers.ToArray())
    End Function

    ''' <summary>
    ''' Removes an operation note and every row tied to it by OTNOTE_CODE, returning True on commit.
    ''' If any statement fails, all earlier deletes are rolled back and False is returned. A code
    ''' with no rows still commits and returns True, because deleting nothing is not an error.
    ''' </summary>
    Public Function DeleteOperationNotes(ByVal OTNote_Code As Long) As Boolean
        Dim sSql As String = ""
        Dim oT_Transaction As OleDbTransaction = Nothing
        Dim Config As New AppSettings
        Dim con As OleDbConnection, Cmd = New OleDbCommand
        con = New OleDbConnection
        Try
            con.ConnectionString = Config.GetConnectionString()
            con.Open()
            Cmd.Connection() = con
            oT_Transaction = con.BeginTransaction
            Cmd.Transaction() = oT_Transaction
            sClinicalUser = Config.GetClinicalUser
            ' Dependent tables are cleared first and the OperationNotes row near the end. Every
            ' statement reuses one command bound to the transaction, so each ExecuteNonQuery takes
            ' part in it.
            sSql = "delete from " & sClinicalUser & "OPERA_SPECIALITY where OTNOTE_CODE=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "delete from " & sClinicalUser & "OPERA_ASST where OTNOTE_CODE=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "delete from " & sClinicalUser & "Opera_Anesthesia where OTNOTE_CODE=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "delete from " & sClinicalUser & "Opera_ScrubNurse where OTNOTE_CODE=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "delete from " & sClinicalUser & "Opera_CirculatingNurse where OTNOTE_CODE=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "delete from  " & sClinicalUser & "OPERA_PREOPDIAGNOSIS where OTNOTE_CODE=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "delete from  " & sClinicalUser & "OPERA_ANAESTHESIATYPE where OTNOTE_CODE=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "delete from  " & sClinicalUser & "Opera_Implants where OTNOTE_CODE=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "delete from  " & sClinicalUser & "OPERA_WOUNDCLOSURE where OTNOTE_CODE=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "delete from  " & sClinicalUser & "OTPOSTORDERS where OTNOTE_CODE=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "delete from  " & sClinicalUser & "OPERA_PROCEDURE where OTNOTE_CODE= " & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            sSql = "Delete from " & sClinicalUser & "OperationNotes where otnote_code=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            ' patientfiles is named without the sClinicalUser prefix, unlike the tables above.
            sSql = "Delete from patientfiles where otnote_code=" & OTNote_Code
            Cmd.CommandText = sSql
            Cmd.ExecuteNonQuery()
            oT_Transaction.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing when GetConnectionString or Open failed, so in that
            ' case there is nothing to roll back.
            If oT_Transaction IsNot Nothing Then oT_Transaction.Rollback()
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active template rows for one note type, limited to the given department codes. Every
    ''' branch aliases its key as Code and its text as OPDESC, so callers read the same columns
    ''' whatever the type; the OPPROCEDURE branch also returns OPERAT_NAME.
    ''' </summary>
    Public Function GetOperationNotesTemplates(ByVal OpNoteType As String, ByVal Str_DPCodes As String) As DataTable
        Dim sSql As String = ""
        Dim Dtresult As New DataTable
        Dim Config As New AppSettings
        Dim con As OleDbConnection, Cmd = New OleDbCommand
        con = New OleDbConnection
        Try
            con.ConnectionString = Config.GetConnectionString()
            con.Open()
            Cmd.Connection() = con
            sClinicalUser = Config.GetClinicalUser
            ' The markers are built before the branch because every query embeds them, and they
            ' are the only parameters on this command.
            Str_DPCodes = AddInListParameters(Cmd, "DP_CODE", Str_DPCodes)

            If OpNoteType = "OPPROCEDURE" Then
                sSql = "Select OPERAT_CODE Code, OPERAT_NAME ,operat_desc OPDESC from " & sClinicalUser & "OPERATIVEPROC where OPERAT_STATUS = 'Y' and DP_CODE in (" & Str_DPCodes & ") order by OPERAT_NAME"
            ElseIf OpNoteType = "OPDIAG" Then
                sSql = "Select POSTOP_CODE Code, POSTOP_DESC OPDESC from " & sClinicalUser & "POSTOPERATIVE where POSTOP_STATUS = 'Y'  and cardiology='N' and DP_CODE in (" & Str_DPCodes & ") order by POSTOP_DESC"
            ElseIf OpNoteType = "OPAPPROACH" Then
                sSql = "Select APROACH_CODE Code, APROACH_DESC OPDESC from " & sClinicalUser & "APROACHINCISION where APROACH_STATUS = 'Y'  and cardiology='N' and DP_CODE in (" & Str_DPCodes & ") order by APROACH_DESC"
            ElseIf OpNoteType = "PREOPDIAG" Then
                sSql = "Select PREOP_CODE Code, PREOP_DESC OPDESC from " & sClinicalUser & "PREOPERATIVE where PREOP_STATUS = 'Y' and cardiology='N'  and DP_CODE in (" & Str_DPCodes & ") order by PREOP_DESC"
            ElseIf OpNoteType = "OPERFINDINGS" Then
                ' The three OPFINDINGMAST branches differ only in OFC_TYPE ('F', 'I', 'A').
                ' Because nvl maps a null OFC_TYPE to 'F', untyped rows show up only under
                ' OPERFINDINGS.
                sSql = "Select OPFIND_CODE Code, OPFIND_DESC OPDESC from " & sClinicalUser & "OPFINDINGMAST where OPFIND_STATUS = 'Y' and nvl(OFC_TYPE,'F')='F'  and DP_CODE in (" & Str_DPCodes & ") order by OPFIND_DESC"
            ElseIf OpNoteType = "PREOPINSTRUCT" Then
                sSql = "Select OPFIND_CODE Code, OPFIND_DESC OPDESC from " & sClinicalUser & "OPFINDINGMAST where OPFIND_STATUS = 'Y' and nvl(OFC_TYPE,'F')='I'  and DP_CODE in (" & Str_DPCodes & ") order by OPFIND_DESC"
            ElseIf OpNoteType = "ADMNINSTRUCT" Then
                sSql = "Select OPFIND_CODE Code, OPFIND_DESC OPDESC from " & sClinicalUser & "OPFINDINGMAST where OPFIND_STATUS = 'Y' and nvl(OFC_TYPE,'F')='A'  and DP_CODE in (" & Str_DPCodes & ") order by OPFIND_DESC"
            End If

            ' An unrecognised OpNoteType leaves sSql empty, so executing it fails, the error is
            ' logged and the method returns Nothing.
            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                Dtresult.Load(dr)
            End Using
            Return Dtresult
        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the dp_code of each matching doctor's speciality, joined through sp_code. There is
    ''' no DISTINCT, so two doctors in the same speciality give duplicate rows. doctor and
    ''' speciality carry no sClinicalUser prefix.
    ''' </summary>
    Public Function GeOpNotesDPCode(ByVal Do_code As String) As DataTable
        Dim sSql As String = ""
        Dim Dtresult As New DataTable
        Dim Config As New AppSettings
        Dim con As OleDbConnection, Cmd = New OleDbCommand
        con = New OleDbConnection
        Try
            con.ConnectionString = Config.GetConnectionString()
            con.Open()
            Cmd.Connection() = con
            sSql = "Select speciality.dp_code from doctor,speciality where doctor.sp_code=speciality.sp_code and doctor.do_code in (" & AddInListParameters(Cmd, "DO_CODE", Do_code) & ")"
            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                Dtresult.Load(dr)
            End Using
            Return Dtresult
        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches active surgical procedures, optionally within one department, and returns at most
    ''' 100 rows. No return type is declared, so the DataTable comes back typed as Object.
    ''' </summary>
    Public Function GetSurProceduresByDpCode(ByVal Dp_Code As String, Optional ByVal SqlStr As String = "", Optional ByVal sWord As String = "")
        Dim sSql As String = ""
        Dim Dtresult As New DataTable
        Dim Config As New AppSettings
        Dim con As OleDbConnection, Cmd = New OleDbCommand
        con = New OleDbConnection
        Try
            con.ConnectionString = Config.GetConnectionString()
            con.Open()
            Cmd.Connection() = con

            ' Filtering and ordering sit in an inner query so that Rownum <= 100 is applied after
            ' sorting rather than before it.
            sSql = "SELECT * FROM (Select SR_CODE,SRC_DESC,DP_CODE from surmast where  SRC_STATUS = 'Y' "
            If Dp_Code <> "" Then
                sSql += " AND DP_CODE = ?  "
                Cmd.Parameters.AddWithValue("DP_CODE", Dp_Code)
            End If
            ' SqlStr is appended as raw SQL between the DP_CODE marker and the SWORD marker, so
            ' any ? inside it would shift the positional binding.
            If SqlStr <> "" Then sSql += SqlStr
            ' Rows sort by where the word first occurs in SRC_DESC, then by the text itself. For
            ' sWord hip, bound as HIP, HIP REPLACEMENT scores 1 and TOTAL HIP scores 7, while a
            ' description without the word scores 0 and sorts ahead of both.
            sSql += " Order by instr(SRC_DESC,?),SRC_DESC) where Rownum <= 100 "
            ' This parameter is added after the optional DP_CODE so that parameter order matches
            ' marker order.
            Cmd.Parameters.AddWithValue("SWORD", sWord.ToUpper)

            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                Dtresult.Load(dr)
            End Using
            Return Dtresult
        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the procedure names recorded for a patient, either under one operation note or, when
    ''' Ot_code is 0, under the patient's highest-numbered note.
    ''' </summary>
    Public Function GetNameofProcedure(ByVal PatientNo As String, ByVal Ot_code As Long, Optional ByVal DoCode As String = "") As DataTable
        Dim sSql As String = ""
        Dim Dtresult As New DataTable
        Dim Config As New AppSettings
        Dim con As OleDbConnection, Cmd = New OleDbCommand
        con = New OleDbConnection
        Try
            con.ConnectionString = Config.GetConnectionString()
            con.Open()
            Cmd.Connection() = con
            sClinicalUser = Config.GetClinicalUser
            ' A zero Ot_code is replaced by the patient's highest OTNOTE_CODE. If the patient has
            ' no notes, nvl yields 0, the filter below is skipped and every procedure for the
            ' patient is returned.
            If Ot_code = 0 Then
                sSql = "select nvl(max(OTNOTE_CODE),0) MaxSlNo from " & sClinicalUser & "OPERATIONNOTES WHERE PT_NO=?"
                Cmd.CommandText = sSql
                Cmd.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))
                Ot_code = Cmd.ExecuteScalar()
                ' The command is reused for the main query, so the scalar's PT_NO is cleared to
                ' keep it from being bound twice.
                Cmd.Parameters.Clear()
            End If

            sSql = "SELECT surmast.SRC_DESC PROCEDURENAME "
            sSql += "   FROM " & sClinicalUser & "OPERA_PROCEDURE,"
            sSql += "    surmast,"
            sSql += "    surtype "
            ' Joining to surtype through ST_CODE also drops procedures whose surmast row has no
            ' matching surtype.
            sSql += "    WHERE(OPERA_PROCEDURE.SR_CODE = surmast.SR_CODE)"
            sSql += "  AND surmast.ST_CODE = surtype.ST_CODE"
            sSql += "  AND OPERA_PROCEDURE.PT_NO = ? "
            Cmd.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))

            ' Only a positive code narrows the result, so a negative value behaves like no filter.
            ' Ot_code is a Long, so it is concatenated as a numeric literal rather than bound.
            If Ot_code > 0 Then
                sSql += "and OPERA_PROCEDURE.OTNOTE_CODE=" & Ot_code & " "
            End If

            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                Dtresult.Load(dr)
            End Using
            Return Dtresult
        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same lookup and latest-note fallback as GetNameofProcedure, but returns distinct
    ''' surtype descriptions, so several procedures of one type give a single row.
    ''' </summary>
    Public Function GetTypeofOperation(ByVal PatientNo As String, ByVal Ot_code As Long, Optional ByVal DoCode As String = "") As DataTable
        Dim sSql As String = ""
        Dim Dtresult As New DataTable
        Dim Config As New AppSettings
        Dim con As OleDbConnection, Cmd = New OleDbCommand
        con = New OleDbConnection
        Try
            con.ConnectionString = Config.GetConnectionString()
            con.Open()
            Cmd.Connection() = con
            sClinicalUser = Config.GetClinicalUser
            If Ot_code = 0 Then
                sSql = "select nvl(max(OTNOTE_CODE),0) MaxSlNo from " & sClinicalUser & "OPERATIONNOTES WHERE PT_NO=?"
                Cmd.CommandText = sSql
                Cmd.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))
                Ot_code = Cmd.ExecuteScalar()
                Cmd.Parameters.Clear()
            End If

            sSql = "SELECT DISTINCT surtype.STC_DESC OPERATIONTYPE"
            sSql += "   FROM " & sClinicalUser & "OPERA_PROCEDURE,"
            sSql += "    surmast,"
            sSql += "    surtype "
            sSql += "    WHERE(OPERA_PROCEDURE.SR_CODE = surmast.SR_CODE)"
            sSql += "  AND surmast.ST_CODE = surtype.ST_CODE"
            sSql += "  AND OPERA_PROCEDURE.PT_NO = ? "
            Cmd.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))

            ' As in GetNameofProcedure, a patient with no notes keeps Ot_code at 0 and gets the
            ' types across all of their procedures.
            If Ot_code > 0 Then
                sSql += "and OPERA_PROCEDURE.OTNOTE_CODE=" & Ot_code & " "
            End If

            Cmd.CommandText = sSql
            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                Dtresult.Load(dr)
            End Using
            Return Dtresult
        Catch ex As Exception
            Config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            con.Dispose()
        End Try

    End Function

End Class
