' Runs two OLE DB queries over goods-received-note tables: one checks whether a supplier's
' delivery note number is already on a live receipt in the current financial year, and the other
' lists receipts for a store over a date range with optional filters. Both methods use the
' class-level connection and command fields in the same way. Each sets the connection string,
' opens the connection, clears the parameters, builds SQL with positional ? placeholders and loads
' the reader into a DataTable. On any exception both log the error and return Nothing, and the
' Finally block clears the parameters and disposes the command and connection whether the query
' succeeded or failed.
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.IO
Imports System.Web.HttpContext
Imports System.Globalization

Imports Cylaza.Sysatro.CAS.Core


Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns the serial numbers of matching receipts, so an empty table means the delivery number
    ''' is free for that supplier this year. Callers must treat Nothing as an error, not as "no
    ''' duplicate". The match ignores case: " dn-12 " is trimmed and upper-cased to "DN-12" and
    ''' compared with the upper-cased column.
    ''' </summary>
    Public Function CheckDeliveryNoDuplication(ByVal GRC_DELNO As String, ByVal SU_CODE As String) As DataTable
        Dim sSQL As String = ""
        Dim Oledr As OleDbDataReader

        Dim tmpDataTable As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            Dim dal As New SettingsDAL
            ' The financial year comes from today's date, so only receipts in the current year are
            ' checked for duplicates.
            Dim sFinYear As String = dal.GetFinancialYear(DateTime.Now.Date)

            sSQL = "   SELECT GRC_SLNO "
            sSQL = sSQL & "    FROM GRNMAST "
            sSQL = sSQL & "   WHERE SU_CODE=? "
            ' OLE DB binds ? placeholders by position, not by name, so each parameter must be
            ' added in the same order as its ? appears in the SQL.
            _OleDbCommand.Parameters.AddWithValue("SU_CODE", If(SU_CODE, ""))
            sSQL = sSQL & "   AND upper(GRC_DELNO)=? "
            _OleDbCommand.Parameters.AddWithValue("GRC_DELNO", GRC_DELNO.Trim.ToUpper)
            sSQL = sSQL & "   AND GRC_FINYEAR=? "
            _OleDbCommand.Parameters.AddWithValue("GRC_FINYEAR", If(sFinYear, ""))
            ' Cancelled receipts are excluded, so their delivery note numbers can be used
            ' again. Rows with a null flag count as not cancelled.
            sSQL = sSQL & "   AND NVL(GRC_CANCEL,'N')='N' "

            _OleDbCommand.CommandText = sSQL

            ' The Using block disposes the reader once Load has read every row.
            Oledr = _OleDbCommand.ExecuteReader
            Using Oledr
                tmpDataTable.Load(Oledr)
            End Using

            Return tmpDataTable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
            " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per receipt header for the store, newest first. The join to GRNDETL is
    ''' needed only by the item and PO filters, and DISTINCT folds together the repeated header rows
    ''' produced when a receipt has several detail lines. Optional filters that are empty or
    ''' whitespace are left out of the query.
    ''' </summary>
    Public Function GetTempGRNList(ByVal StoreCode As String, ByVal DateFrom As DateTime, ByVal DateTo As DateTime, Optional ByVal itcode As String = "", Optional ByVal pono As String = "", Optional ByVal sGrnNo As String = "", Optional ByVal sSuCode As String = "") As DataTable

        Dim sSQL As String = ""

        Dim tmpDataTable As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            sSQL = "   SELECT DISTINCT GRNMAST.GRD_DATE,GRNMAST.GR_NO,GRNMAST.SU_CODE, "
            sSQL = sSQL & "         GRNMAST.GRD_DELDATE,GRNMAST.GRC_DELNO, GRNMAST.GRN_AMOUNT, "
            sSQL = sSQL & "         NVL (GRNMAST.GRC_CANCEL, 'N') GRC_CANCEL,grnmast.grc_slno, "
            sSQL = sSQL & "         INITCAP (users.usc_name) usc_name,SUPPLIER.SUC_NAME,NVL (GRNMAST.GRC_CLOSED, 'N') GRC_CLOSED "
            sSQL = sSQL & "    FROM GRNMAST, USERS, SUPPLIER,GRNDETL "
            sSQL = sSQL & "   WHERE     GRNMAST.US_CODE = USERS.US_CODE "
            sSQL = sSQL & "         AND GRNMAST.grc_slno = GRNDETL.grc_slno "
            sSQL = sSQL & "         AND GRNMAST.SU_CODE = SUPPLIER.SU_CODE "
            sSQL = sSQL & "         AND GRNMAST.ST_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("ST_CODE", If(StoreCode, ""))
            ' Each filter appends its clause and its parameter together, which keeps the
            ' positional binding in step.
            If itcode.Trim.Length > 0 Then
                sSQL &= "         AND GRNDETL.IT_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("IT_CODE", itcode.Trim)
            End If
            If pono.Trim.Length > 0 Then
                ' The subquery finds a PO number only for detail lines of type 'P' whose GRC_DOCNO
                ' is a PORDMAST serial. Any other line yields null and never matches.
                sSQL = sSQL & "         AND (SELECT PO_NO FROM PORDMAST WHERE PORDMAST.POC_SLNO=GRNDETL.GRC_DOCNO AND GRNDETL.GRC_TYPE='P')=? "
                _OleDbCommand.Parameters.AddWithValue("PO_NO", pono.Trim)
            End If
            If sGrnNo.Trim.Length > 0 Then
                sSQL = sSQL & "         AND GRNMAST.GR_NO = ? "
                _OleDbCommand.Parameters.AddWithValue("GR_NO", sGrnNo.Trim)
            End If
            If sSuCode.Trim.Length > 0 Then
                sSQL = sSQL & "         AND GRNMAST.SU_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("SU_CODE", sSuCode.Trim)
            End If
            ' Only the date part of each bound is used. A DateFrom at 14:30 still starts at
            ' 00:00:00 that day, and the range runs to 23:59:59 on DateTo.
            sSQL = sSQL & "         AND GRNMAST.GRD_DATE >= TO_DATE ( '" & DateFrom.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSQL = sSQL & "         AND GRNMAST.GRD_DATE <=TO_DATE ( '" & DateTo.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sSQL &= "ORDER BY GRNMAST.GRD_DATE DESC, GRNMAST.GR_NO DESC"

            _OleDbCommand.CommandText = sSQL

            Using Oledr As OleDbDataReader = _OleDbCommand.ExecuteReader
                tmpDataTable.Load(Oledr)
            End Using

            Return tmpDataTable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & _
            " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
