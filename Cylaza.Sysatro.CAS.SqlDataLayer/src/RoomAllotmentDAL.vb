' Reads active doctors for one MH_CODE and bed bookings within a date range, and sets the
' BKC_CANCEL flag on a single booking, all through OleDb with Oracle-style SQL (NVL, INITCAP,
' TO_DATE). Each method opens its own connection from the AppSettings connection string, binds
' values as positional "?" parameters, and disposes the command and connection in Finally. On any
' exception, each method logs through settings.SaveTextToFile and returns Nothing, so callers must
' treat Nothing as failure rather than as an empty result.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.CoreObjects
Imports System.Web.HttpContext
Imports System.Reflection
Imports System.Data.OleDb

Public Class RoomAllotmentDAL
    ''' <summary>
    ''' Returns doctors joined to DOCTOR_MULTI for the given mhcode, keeping only rows where both
    ''' DOC_STATUS columns are 'Y', ordered by DOC_ORDER and then name; the doctorname column holds
    ''' INITCAP's title-cased DOC_NAME.
    ''' </summary>
    Public Function GetDoc(ByVal mhcode As String) As DataTable
        Dim settings As New AppSettings

        Dim Sql As String = ""
        Dim cmd As New OleDb.OleDbCommand
        Dim mycon As New OleDb.OleDbConnection
        Dim un As String
        Dim dt As New DataTable

        Try
            un = settings.GetClinicalUser()
            mycon.ConnectionString = settings.GetConnectionString()
            mycon.Open()
            Sql = "   SELECT DOCTOR.DO_CODE, "
            Sql += "         DOCTOR.DOC_NAME, "
            Sql += "         INITCAP (DOCTOR.DOC_NAME) doctorname, "
            Sql += "         DOCTOR.DOC_ALIAS, "
            Sql += "         DOCTOR_MULTI.DOC_RENTYPE, "
            Sql += "         DOCTOR_MULTI.DOC_NONCON, "
            Sql += "         DOCTOR_MULTI.DON_CONFIRST, "
            Sql += "         DOCTOR.DT_CODE, "
            Sql += "         doc_qual "
            Sql += "    FROM DOCTOR, DOCTOR_MULTI "
            Sql += "   WHERE     (DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE) "
            Sql += "         AND (DOCTOR_MULTI.MH_CODE = ?) "
            Sql += "         AND (DOCTOR.DOC_STATUS = 'Y') "
            Sql += "         AND (DOCTOR_MULTI.DOC_STATUS = 'Y') "
            Sql += "ORDER BY DOCTOR.DOC_ORDER, DOCTOR.DOC_NAME ASC "
            cmd.Connection = mycon
            cmd.CommandText = Sql
            ' OleDb matches parameters by position, not by name, so the "?" name is ignored; a
            ' Nothing mhcode is bound as an empty string.
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            Using reader As OleDbDataReader = cmd.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            ' The log text reads Current.Request.RawUrl, so this handler depends on a current HTTP
            ' request being present.
            settings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            mycon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Builds the booking query step by step, adding parameters in the same order as their
    ''' placeholders: doctor codes first, then the status.
    ''' </summary>
    Public Function GetData(ByVal docode As String, ByVal fdate As Date, ByVal tdate As Date, ByVal stat As String) As DataTable
        Dim settings As New AppSettings

        Dim Sql As String = ""
        Dim cdrDataReader As OleDbDataReader
        Dim cmd As New OleDb.OleDbCommand
        Dim mycon As New OleDb.OleDbConnection
        Dim un As String
        Dim dt As New DataTable

        Try
            un = settings.GetClinicalUser()
            mycon.ConnectionString = settings.GetConnectionString()
            mycon.Open()
            Sql = "  SELECT BEDBOOKING.BK_SLNO, "
            Sql += "           BEDBOOKING.BKD_DATE, "
            Sql += "            NVL(BEDBOOKING.PT_NO,'-') PT_NO,  "
            Sql += "            NVL(ROOMTYPE.RTC_DESC,'-') RTC_DESC,            "
            Sql += "            NVL(DOCTOR.DOC_NAME,'-') DOC_NAME, "
            Sql += "            BEDBOOKING.BKD_BOOKING,    "
            Sql += "            NVL(BEDBOOKING.PTC_PTNAME,'-') PTC_PTNAME,    "
            Sql += "         NVL((select sac_alias from salutation where sa_code= (select sa_code from patient where pt_no=bedbooking.pt_no)),'-') sacalias, "
            Sql += "            BEDBOOKING.BKC_CANCEL   "
            Sql += "    FROM BEDBOOKING,DOCTOR,ROOMTYPE "
            Sql += "WHERE ROOMTYPE.RT_CODE = BEDBOOKING.RT_CODE AND "
            Sql += "        DOCTOR.DO_CODE = BEDBOOKING.DO_CODE AND "
            ' VB string comparison treats Nothing as "", so both an empty and a Nothing docode
            ' skip the doctor filter entirely.
            If docode <> "" Then
                Dim codes As String() = docode.Split(","c)
                Sql += "        BEDBOOKING.DO_CODE IN ("
                For i As Integer = 0 To codes.Length - 1
                    Dim code As String = codes(i).Trim()
                    ' Accepts codes that are wrapped in single quotes. For example, "'D1', 'O''B'"
                    ' splits and trims to 'D1' and 'O''B'. Removing the outer quotes and
                    ' un-doubling the inner ones gives D1 and O'B, and each value is bound as its
                    ' own "?".
                    If code.Length >= 2 AndAlso code.StartsWith("'") AndAlso code.EndsWith("'") Then
                        code = code.Substring(1, code.Length - 2).Replace("''", "'")
                    End If
                    Sql += If(i > 0, ",?", "?")
                    cmd.Parameters.AddWithValue("?", code)
                Next
                Sql += ") AND "
            End If
            ' The dates are inlined as dd/MM/yyyy text. The invariant culture keeps that format
            ' fixed. .Date drops the time of day, so the range runs from fdate's midnight through
            ' 23:59:59 on tdate, and both ends are inclusive.
            Sql += "        BEDBOOKING.BKD_BOOKING >= (TO_DATE('" & fdate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')) AND "
            Sql += "        BEDBOOKING.BKD_BOOKING <= (TO_DATE('" & tdate.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            ' Only the exact string "All" skips the cancel filter. A Nothing stat is not "All", so
            ' it adds the filter with "" bound as the value.
            If stat <> "All" Then
                Sql += " and BEDBOOKING.BKC_CANCEL=?"
                cmd.Parameters.AddWithValue("?", If(stat, ""))
            End If
            Sql += " ORDER BY DOCTOR.DOC_NAME,BEDBOOKING.BKD_BOOKING "
            cmd.Connection = mycon
            cmd.CommandText = Sql

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            mycon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Sets BKC_CANCEL to stat on the row whose BK_SLNO matches, inside a transaction. It returns
    ''' "success" once the commit runs, whether or not any row matched, and it returns Nothing on
    ''' failure.
    ''' </summary>
    Public Function SaveData(ByVal stat As String, ByVal bkslno As String) As String
        Dim settings As New AppSettings
        Dim idt, quot As New DataTable
        Dim Sql As String = ""
        Dim cmd As New OleDb.OleDbCommand
        Dim mycon As New OleDb.OleDbConnection
        Dim tran As OleDbTransaction = Nothing

        Try
            mycon.ConnectionString = settings.GetConnectionString()
            mycon.Open()
            cmd.Connection = mycon
            tran = mycon.BeginTransaction
            cmd.Transaction = tran

            Sql = "UPDATE BEDBOOKING SET BKC_CANCEL = ? WHERE BK_SLNO = ? "
            cmd.CommandText = Sql
            cmd.Parameters.AddWithValue("?", If(stat, ""))
            cmd.Parameters.AddWithValue("?", If(bkslno, ""))
            cmd.ExecuteNonQuery()
            tran.Commit()
            mycon.Close()
            Return "success"
        Catch ex As Exception
            ' tran stays Nothing if opening the connection or beginning the transaction failed, so
            ' rollback is attempted only once a transaction exists.
            If tran IsNot Nothing Then
                If tran IsNot Nothing Then tran.Rollback()
            End If
            settings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            mycon.Dispose()
        End Try
    End Function
End Class
