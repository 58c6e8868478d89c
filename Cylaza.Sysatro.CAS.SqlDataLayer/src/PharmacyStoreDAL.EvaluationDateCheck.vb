' Checks whether a from/to date range overlaps any evaluation period stored in VENDOR_EVAL and
' returns the number of overlapping rows. It uses the class's shared connection and command
' fields, and it disposes both after every call.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient
Imports System.Web
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Reflection

Partial Public Class PharmacyStoreDAL

#Region "변수"

#End Region

#Region "조제업체 평가유효기간 중복"
    Public Function EvaluationDateCheck(ByVal fDate As Date, ByVal tDate As Date) As Integer
        Dim sSQL As String = String.Empty
        Dim dt As DataTable
        Dim result As Integer = 0

        dt = New DataTable()

        Try
            With _sqlCon
                _sqlCon.ConnectionString = _appSetting.GetConnectionString()
                _sqlCon.Open()
                _OleDbCommand.Connection = _sqlCon

                ' A row counts as overlapping in three cases: fDate falls inside the row's period,
                ' tDate falls inside it, or the row's period lies strictly within fDate..tDate.
                ' For example, a stored period of 01/03–31/03 checked against 01/02–30/04 matches
                ' only the third case. BETWEEN is inclusive, so periods that share an end day also
                ' count.
                sSQL = " select nvl ( count ( VED_FDATE ) , 0 ) "
                sSQL &= "from VENDOR_EVAL where (to_date(?,'dd/mm/yyyy') between VED_FDATE and VED_TDATE) or  "
                sSQL &= "(to_date(?,'dd/mm/yyyy') between VED_FDATE and VED_TDATE) or  (to_date(?,'dd/mm/yyyy') < VED_FDATE and VED_TDATE < to_date(?,'dd/mm/yyyy'))  "
                _OleDbCommand.CommandText = sSQL
                _OleDbCommand.Parameters.Clear()
                ' OleDb binds "?" by position, so the parameters must be added as fDate, tDate,
                ' fDate, tDate. The .NET "dd/MM/yyyy" text matches the SQL's 'dd/mm/yyyy' mask.
                _OleDbCommand.Parameters.AddWithValue("?", _genFun.GetDateString(fDate, "dd/MM/yyyy"))
                _OleDbCommand.Parameters.AddWithValue("?", _genFun.GetDateString(tDate, "dd/MM/yyyy"))
                _OleDbCommand.Parameters.AddWithValue("?", _genFun.GetDateString(fDate, "dd/MM/yyyy"))
                _OleDbCommand.Parameters.AddWithValue("?", _genFun.GetDateString(tDate, "dd/MM/yyyy"))

                ' The count is returned unchanged, so any value above zero means an overlap.
                result = CInt(_OleDbCommand.ExecuteScalar)

            End With

            Return result

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller gets 1, the same value as an overlap, so it is never read as no
            ' overlap.
            Return 1
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
#End Region

End Class
