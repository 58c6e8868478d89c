' Looks up the anesthesia description and code for one theatre booking, chosen by its booking
' serial number and a second code. It first takes the code recorded on the linked surgery request
' and, when that query finds no rows or a null code, falls back to the code stored on the booking
' itself. Both queries share one connection and command. Errors are logged and give Nothing.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreDataObjects
Imports System.Web

Partial Public Class TheaterDAL

#Region "Anesthesia Plan"

    ''' <summary>
    ''' To Get the Anesthesia type for Anesthesia Plan
    ''' </summary>
    Public Function GetAnesthesiaType(ByVal Tb_Slno As String, ByVal Mh_code As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim objsysconn As New OleDbConnection
        Dim objsyscmd As New OleDbCommand
        Dim oDt As New DataTable
        Dim str As String = ""
        Try
            objsysconn.ConnectionString = oAppSettings.GetConnectionString()
            objsysconn.Open()
            objsyscmd.Connection = objsysconn

            str = "            SELECT ANESTYPE.ANC_DESC, ANESTYPE.AN_CODE"
            str = str & "    FROM patsurreqmast, anestype, theatbook"
            str = str & "   WHERE     PATSURREQMAST.AN_CODE = ANESTYPE.AN_CODE"
            str = str & "         AND PATSURREQMAST.SR_SLNO = THEATBOOK.SR_SLNO"
            str = str & "         AND theatbook.tb_slno = ?"
            str = str & "        and theatbook.TBC_MHCODE=?"

            objsyscmd.CommandText = str
            objsyscmd.Parameters.Clear()
            ' OleDb binds "?" placeholders by position, so Tb_Slno must be added before Mh_code,
            ' matching tb_slno then TBC_MHCODE in the SQL; both are trimmed first.
            objsyscmd.Parameters.AddWithValue("?", Tb_Slno.Trim)
            objsyscmd.Parameters.AddWithValue("?", Mh_code.Trim)
            Using objdr As OleDbDataReader = objsyscmd.ExecuteReader()
                oDt.Load(objdr)
            End Using
            ' Only the first row's AN_CODE is tested; when it is non-null the request-based result
            ' is returned unchanged.
            If oDt.Rows.Count > 0 Then
                If IsDBNull(oDt.Rows(0).Item("AN_CODE")) = True Then
                    ' Clear removes rows but keeps the loaded columns, so the fallback rows load
                    ' into the same ANC_DESC/AN_CODE schema.
                    oDt.Clear()
                    str = "            SELECT ANESTYPE.ANC_DESC, ANESTYPE.AN_CODE"
                    str = str & "    FROM  anestype, theatbook"
                    str = str & "   WHERE     THEATBOOK.AN_CODE = ANESTYPE.AN_CODE"
                    str = str & "         AND theatbook.tb_slno = ?"
                    str = str & "        and theatbook.TBC_MHCODE=?"
                    objsyscmd.CommandText = str
                    objsyscmd.Parameters.Clear()
                    objsyscmd.Parameters.AddWithValue("?", Tb_Slno.Trim)
                    objsyscmd.Parameters.AddWithValue("?", Mh_code.Trim)
                    Using objdr1 As OleDbDataReader = objsyscmd.ExecuteReader()
                        oDt.Load(objdr1)
                    End Using
                End If
            Else
                ' No request-based row, so the same booking-level fallback query runs.
                oDt.Clear()
                str = "            SELECT ANESTYPE.ANC_DESC, ANESTYPE.AN_CODE"
                str = str & "    FROM  anestype, theatbook"
                str = str & "   WHERE     THEATBOOK.AN_CODE = ANESTYPE.AN_CODE"
                str = str & "         AND theatbook.tb_slno = ?"
                str = str & "        and theatbook.TBC_MHCODE=?"
                objsyscmd.CommandText = str
                objsyscmd.Parameters.Clear()
                objsyscmd.Parameters.AddWithValue("?", Tb_Slno.Trim)
                objsyscmd.Parameters.AddWithValue("?", Mh_code.Trim)
                Using objdr2 As OleDbDataReader = objsyscmd.ExecuteReader()
                    oDt.Load(objdr2)
                End Using
            End If
            objsysconn.Close()
            Return oDt
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so this call expects to run inside a
            ' web request.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing on failure, unlike the empty table they get when no query
            ' matches.
            Return Nothing
        Finally
            ' Finally also runs after the Return above; closing an already closed OleDbConnection
            ' does nothing.
            objsysconn.Close()
            objsyscmd.Dispose()
            objsysconn.Dispose()
            oAppSettings = Nothing
        End Try
    End Function

#End Region

End Class
