' Saves one petty cash entry, choosing an insert, an edit or a cancel flag update from the mode
' letter. Every statement binds its values by marker position. The number of rows the edit or
' cancel changes decides whether the APPLOG audit row is written. Both statements run on one
' command inside one transaction. A mode other than "S", "E" or "D" runs no statement, yet still
' commits and returns True.
Imports System.Data.OleDb
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class IPPettyCashDAL

    ''' <summary>
    ''' Saves one IP petty cash entry in IPPETTYCASH, the table this class reads. Mode "S" adds it
    ''' with a new PC_NO and PCC_SLNO, "E" edits it and "D" sets its cancel flag; an edit or a
    ''' cancel that hits one row also writes the applog row, in the same transaction.
    ''' </summary>
    Public Function SavePettyCash(ByVal OPPettyCashDto As OPPettyCashDto, ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim objTrace As New AppSettings
        Dim Oledbconnection As New OleDbConnection
        Dim oledbcomm As New OleDbCommand
        Dim oledbtrans As OleDbTransaction = Nothing
        Dim Sql As String = ""
        Dim count As Integer = 0
        Try
            Oledbconnection.ConnectionString = objTrace.GetConnectionString
            Oledbconnection.Open()
            oledbcomm.Connection = Oledbconnection
            oledbtrans = Oledbconnection.BeginTransaction()
            oledbcomm.Transaction = oledbtrans
            With OPPettyCashDto
                If mode = "S" Then
                    ' The new PC_NO and PCC_SLNO are written back into the DTO, so the caller sees
                    ' the numbers that were assigned. The serial number is keyed by the current
                    ' year and the session's hospital code.
                    .PC_NO = GePettyCashNo(Convert.ToString(HttpContext.Current.Session("HoCode")))
                    .PCC_SLNO = GetSlNo(DateTime.Now.Year.ToString(), Convert.ToString(HttpContext.Current.Session("HoCode")))
                    Sql = " INSERT INTO IPPETTYCASH ( PCC_TYPE, DO_CODE, PCN_AMOUNT, PCC_DESC, PCC_SLNO, PCC_CANCEL, PC_NO, PCD_DATE, US_CODE, CN_CODE, ITC_MHCODE ) "
                    ' The date is sent as invariant dd/MM/yyyy text to match this TO_DATE mask, so
                    ' the server culture does not matter and any time of day is dropped.
                    Sql = Sql & " VALUES ( ?, ?, ?, ?, ?, ?, ?, TO_DATE(?,'dd/mm/yyyy'), ?, ?, ? ) "
                    oledbcomm.Parameters.AddWithValue("?", If(.PCC_TYPE, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.DoCode, ""))
                    oledbcomm.Parameters.AddWithValue("?", .PCN_AMOUNT)
                    oledbcomm.Parameters.AddWithValue("?", If(.PCC_DESC, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.PCC_SLNO, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.PCC_CANCEL, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.PC_NO, ""))
                    oledbcomm.Parameters.AddWithValue("?", .PCD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    oledbcomm.Parameters.AddWithValue("?", If(.US_CODE, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.CN_CODE, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.PCC_MHCODE, ""))
                ElseIf mode = "E" Then
                    ' An edit finds its row by PCC_SLNO only and leaves PC_NO, the date and the
                    ' cancel flag unchanged.
                    Sql = " UPDATE IPPETTYCASH SET PCC_TYPE = ?, DO_CODE = ?, PCN_AMOUNT = ?, PCC_DESC = ?, CN_CODE = ? WHERE PCC_SLNO = ? "
                    oledbcomm.Parameters.AddWithValue("?", If(.PCC_TYPE, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.DoCode, ""))
                    oledbcomm.Parameters.AddWithValue("?", .PCN_AMOUNT)
                    oledbcomm.Parameters.AddWithValue("?", If(.PCC_DESC, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.CN_CODE, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.PCC_SLNO, ""))
                ElseIf mode = "D" Then
                    ' A cancel stores whatever PCC_CANCEL value the DTO carries.
                    Sql = " UPDATE IPPETTYCASH SET PCC_CANCEL = ? WHERE PCC_SLNO = ? "
                    oledbcomm.Parameters.AddWithValue("?", If(.PCC_CANCEL, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.PCC_SLNO, ""))
                End If
            End With
            ' count stays 0 when no mode matched, which also skips the log.
            If Sql <> "" Then
                oledbcomm.CommandText = Sql
                count = oledbcomm.ExecuteNonQuery()
            End If
            ' The log is written only when exactly one row changed. With 0 rows or several, the
            ' update still commits but nothing is logged.
            If (mode = "E" Or mode = "D") And count = 1 Then
                With _ApplogDTO
                    Sql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                    Sql = Sql & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                    ' APD_DATE and APD_DOCDATE both take the database's SYSDATE.
                    Sql = Sql & ", apc_mhcode,APC_REASON  ) VALUES ( ? , SYSDATE , ? , SYSDATE , ? , ? , ? , ? , ? , ? , ? , ? , ? ) "
                    ' Clearing removes the update's values, which would otherwise fill the log's
                    ' first markers.
                    oledbcomm.Parameters.Clear()
                    oledbcomm.Parameters.AddWithValue("?", If(.APC_MODULE, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.APC_DOCNO, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.APC_TYPE, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.APC_BEFORE, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.APC_ACTION, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.APC_AFTER, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.PT_NO, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.US_CODE, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.CREATED_US_CODE, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.apc_mhcode, ""))
                    oledbcomm.Parameters.AddWithValue("?", If(.APC_REASON, ""))
                    oledbcomm.CommandText = Sql
                    oledbcomm.ExecuteNonQuery()
                End With
            End If
            oledbtrans.Commit()
            Oledbconnection.Close()
            Return True
        Catch ex As Exception
            ' oledbtrans is Nothing when Open fails, so there is nothing to roll back.
            If oledbtrans IsNot Nothing Then oledbtrans.Rollback()
            objTrace.SaveTextToFile("Method : " & MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oledbcomm.Dispose()
            Oledbconnection.Dispose()
        End Try
    End Function

End Class
