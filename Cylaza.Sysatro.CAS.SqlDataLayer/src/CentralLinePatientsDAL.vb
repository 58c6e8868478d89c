' Saves and reloads per-admission line records in one of two Oracle tables, VENTILATORPATLIST or
' CENTRALLINE, over OLE DB. The choice between them is made by the string "Ventilator": in the
' save it is the header DTO's CallFrom, and in the load it is the Form argument. Saving runs
' inside one transaction and, for each list item, first counts matching rows and then issues
' either an UPDATE or an INSERT. Loading returns the rows for a patient and admission, filtered by
' the session's "HoCode". Every query uses positional "?" placeholders, so the order of
' AddParameter calls must match the order of the placeholders in the SQL text.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Public Class CentralLinePatientsDAL

    ''' <summary>
    ''' OLE DB binds parameters by position, so every one is named "?". A Nothing value is replaced
    ''' with an empty string so that each placeholder still receives a bound value.
    ''' </summary>
    Private Sub AddParameter(ByVal com As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then value = ""
        com.Parameters.AddWithValue("?", value)
    End Sub

    ''' <summary>
    ''' The header DTO supplies PtNo, IpNo, UsCode, DoCode, MhCode and CallFrom, and each list item
    ''' supplies SerialNo, InsertDate and RemoveDate. Returns True only after the commit, and
    ''' returns False after logging any exception.
    ''' </summary>
    Public Function SaveCentralLinePatientDetails(ByVal _centralLineDTO As CentralLinePatientsDto, ByVal _ListCentralPatients As List(Of CentralLinePatientsDto)) As Boolean
        Dim ObjAppSettings As New AppSettings
        Dim cnn As OleDbConnection
        Dim com As New OleDbCommand
        cnn = New OleDbConnection

        Dim ObjTrans As OleDb.OleDbTransaction
        Dim RetStatus As String = ""

        Dim ExistCheck As String = ""
        Dim Msg As String = ""
        Dim ItemCount As Integer = 0
        Dim Query As String = ""
        Try
            cnn.ConnectionString = ObjAppSettings.GetConnectionString
            cnn.Open()
            com.Connection = cnn
            ' The command is reused for every statement, so it is enlisted in the transaction
            ' once, here, before any rows are processed.
            ObjTrans = cnn.BeginTransaction
            com.Transaction = ObjTrans
            ' Only an exact match with "Ventilator" selects VENTILATORPATLIST. Every other value,
            ' including an empty one, goes to CENTRALLINE.
            If (_centralLineDTO.CallFrom = "Ventilator") Then
                For Each _CenList As CentralLinePatientsDto In _ListCentralPatients
                    With _CenList
                        'Check Already Exist 
                        Query = " Select count(*) from VENTILATORPATLIST where PT_NO = ? AND IP_NO = ? AND VPN_SLNO = ? "
                        ' Clears the parameters left over from the previous item's UPDATE or
                        ' INSERT, since the same command object serves every item.
                        com.Parameters.Clear()
                        AddParameter(com, _centralLineDTO.PtNo)
                        AddParameter(com, _centralLineDTO.IpNo)
                        AddParameter(com, .SerialNo)
                        com.CommandText = Query
                        ' COUNT(*) comes back as an Object and is converted implicitly to Integer.
                        ' A nonzero count means a row already exists for this patient, admission
                        ' and serial number.
                        ItemCount = com.ExecuteScalar
                        ' Clears the three existence parameters so the UPDATE or INSERT binds from
                        ' its first placeholder.
                        com.Parameters.Clear()
                        If ItemCount > 0 Then 'Exist
                            ' Parameter order is US_CODE, PT_NO, IP_NO, DO_CODE, insert date, the
                            ' optional removal date, then the serial number and IP_NO for the
                            ' WHERE clause. That gives 8 parameters when a removal date is present
                            ' and 7 when it is not.
                            ExistCheck = " Update VENTILATORPATLIST Set US_CODE = ?,PT_NO=?,IP_NO=?, "
                            AddParameter(com, _centralLineDTO.UsCode)
                            AddParameter(com, _centralLineDTO.PtNo)
                            AddParameter(com, _centralLineDTO.IpNo)
                            ' The .NET pattern "hh:mm:ss tt" under the invariant culture renders
                            ' 2:30 PM as "02:30:00 PM", which matches Oracle's HH12:MI:SS AM mask
                            ' in to_date.
                            ExistCheck &= " DO_CODE = ?,VPD_INSERTDATE = to_date(?,'dd/MM/yyyy HH12:MI:SS AM'), "
                            AddParameter(com, _centralLineDTO.DoCode)
                            AddParameter(com, .InsertDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
                            ' Date.MinValue means no removal date. In that case the removal column
                            ' is left out of the SET list, so any stored value stays unchanged.
                            If .RemoveDate <> Date.MinValue Then
                                ExistCheck &= " VPD_REMOVEDATE = to_date(?,'dd/MM/yyyy HH12:MI:SS AM'), "
                                AddParameter(com, .RemoveDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
                            End If
                            ' The edit timestamp comes from the database clock (sysdate), not from
                            ' the client.
                            ExistCheck &= " VPD_EDDATE = sysdate where VPN_SLNO = ? AND IP_NO = ? "
                            AddParameter(com, .SerialNo)
                            AddParameter(com, _centralLineDTO.IpNo)
                        Else  ' NOT EXIST ... NEW
                            ' The column list and the VALUES list are built in step.
                            ' VPD_REMOVEDATE is added here only under the same condition that adds
                            ' its placeholder further down, so the column and value counts stay
                            ' equal: 8 placeholders plus sysdate with a removal date, 7 plus
                            ' sysdate without one.
                            ExistCheck = " INSERT INTO VENTILATORPATLIST(VPN_SLNO,US_CODE,PT_NO,IP_NO,DO_CODE,MH_CODE,VPD_INSERTDATE, "
                            If .RemoveDate <> Date.MinValue Then
                                ExistCheck &= " VPD_REMOVEDATE,"
                            End If
                            ExistCheck &= " VPD_EDDATE ) "
                            ExistCheck &= " VALUES (?,?,?,?,?, "
                            AddParameter(com, .SerialNo)
                            AddParameter(com, _centralLineDTO.UsCode)
                            AddParameter(com, _centralLineDTO.PtNo)
                            AddParameter(com, _centralLineDTO.IpNo)
                            AddParameter(com, _centralLineDTO.DoCode)
                            ExistCheck &= " ?,to_date(?,'dd/MM/yyyy HH12:MI:SS AM'), "
                            AddParameter(com, _centralLineDTO.MhCode)
                            AddParameter(com, .InsertDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
                            If .RemoveDate <> Date.MinValue Then
                                ExistCheck &= " to_date(?,'dd/MM/yyyy HH12:MI:SS AM'), "
                                AddParameter(com, .RemoveDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
                            End If
                            ExistCheck &= " sysdate )"
                        End If
                        ' Both branches above assign a non-empty statement, so each item runs
                        ' exactly one UPDATE or INSERT.
                        If ExistCheck <> "" Then
                            com.CommandText = ExistCheck
                            com.ExecuteNonQuery()
                        End If
                    End With
                Next

            Else 'Other Code

                ' Same check-then-update-or-insert sequence as the ventilator branch, using the
                ' CLN_ and CLD_ columns of CENTRALLINE. The placeholder and parameter counts are
                ' identical.
                For Each _ClsList As CentralLinePatientsDto In _ListCentralPatients
                    With _ClsList
                        'Check Already Exist 
                        Query = " Select count(*) from CENTRALLINE where PT_NO = ? AND IP_NO = ? AND CLN_SLNO = ? "
                        com.Parameters.Clear()
                        AddParameter(com, _centralLineDTO.PtNo)
                        AddParameter(com, _centralLineDTO.IpNo)
                        AddParameter(com, .SerialNo)
                        com.CommandText = Query
                        ItemCount = com.ExecuteScalar
                        com.Parameters.Clear()
                        If ItemCount > 0 Then 'Exist
                            ExistCheck = " Update CENTRALLINE Set US_CODE = ?,PT_NO=?,IP_NO=?, "
                            AddParameter(com, _centralLineDTO.UsCode)
                            AddParameter(com, _centralLineDTO.PtNo)
                            AddParameter(com, _centralLineDTO.IpNo)
                            ExistCheck &= " DO_CODE = ?,CLD_INSERTDATE = to_date(?,'dd/MM/yyyy HH12:MI:SS AM'), "
                            AddParameter(com, _centralLineDTO.DoCode)
                            AddParameter(com, .InsertDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
                            If .RemoveDate <> Date.MinValue Then
                                ExistCheck &= " CLD_REMOVEDATE = to_date(?,'dd/MM/yyyy HH12:MI:SS AM'), "
                                AddParameter(com, .RemoveDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
                            End If
                            ExistCheck &= " CLD_EDDATE = sysdate where CLN_SLNO = ? AND IP_NO = ? "
                            AddParameter(com, .SerialNo)
                            AddParameter(com, _centralLineDTO.IpNo)
                        Else  ' NOT EXIST ... NEW
                            ExistCheck = " INSERT INTO CENTRALLINE(CLN_SLNO,US_CODE,PT_NO,IP_NO,DO_CODE,MH_CODE,CLD_INSERTDATE, "
                            If .RemoveDate <> Date.MinValue Then
                                ExistCheck &= " CLD_REMOVEDATE,"
                            End If
                            ExistCheck &= " CLD_EDDATE ) "
                            ExistCheck &= " VALUES (?,?,?,?,?, "
                            AddParameter(com, .SerialNo)
                            AddParameter(com, _centralLineDTO.UsCode)
                            AddParameter(com, _centralLineDTO.PtNo)
                            AddParameter(com, _centralLineDTO.IpNo)
                            AddParameter(com, _centralLineDTO.DoCode)
                            ExistCheck &= " ?,to_date(?,'dd/MM/yyyy HH12:MI:SS AM'), "
                            AddParameter(com, _centralLineDTO.MhCode)
                            AddParameter(com, .InsertDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
                            If .RemoveDate <> Date.MinValue Then
                                ExistCheck &= " to_date(?,'dd/MM/yyyy HH12:MI:SS AM'), "
                                AddParameter(com, .RemoveDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture))
                            End If
                            ExistCheck &= " sysdate )"
                        End If
                        If ExistCheck <> "" Then
                            com.CommandText = ExistCheck
                            com.ExecuteNonQuery()
                        End If
                    End With
                Next
            End If
            ' The commit runs only after every item has succeeded. An exception on any item jumps
            ' to the Catch block before this line, so no item from the call is committed.
            ObjTrans.Commit()
            cnn.Close()
            Return True
        Catch ex As Exception
            Dim objAppSettings1 As AppSettings = ObjAppSettings
            ' The log entry includes Request.RawUrl, which requires a current HTTP request.
            objAppSettings1.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Finally runs after both Return paths, so the command and the connection are disposed
            ' whether the save succeeds or fails.
            com.Dispose()
            cnn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Form picks the table in the same way CallFrom does in the save. Returns a DataTable with the
    ''' columns ItemSlno, InsertDate, RemovalDate and Cancelled, or Nothing if anything throws.
    ''' </summary>
    Public Function LoadCentralLinePatientDetails(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal Form As String = "") As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim cnn As New OleDbConnection
        Dim com As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim Code As String = ""
        Try
            cnn.ConnectionString = ObjAppSettings.GetConnectionString
            cnn.Open()
            com.Connection = cnn
            If (Form = "Ventilator") Then
                ' InsertDate is returned as a date value, while RemovalDate is formatted as text
                ' in the same dd/MM/yyyy 12-hour form used for saving. Cancelled is a constant 0
                ' on every row.
                strSQL = " Select VPN_SLNO as ItemSlno,VPD_INSERTDATE as InsertDate,TO_CHAR(VPD_REMOVEDATE,'DD/MM/YYYY HH12:MI:SS AM') as RemovalDate,0 as Cancelled "
                strSQL &= " from VENTILATORPATLIST Where PT_NO = ? AND IP_NO= ? AND MH_CODE = ?"
                strSQL &= " Order by VPN_SLNO "
            Else
                strSQL = " Select CLN_SLNO as ItemSlno,CLD_INSERTDATE as InsertDate,TO_CHAR(CLD_REMOVEDATE,'DD/MM/YYYY HH12:MI:SS AM') as RemovalDate,0 as Cancelled "
                strSQL &= " from CENTRALLINE Where PT_NO = ? AND IP_NO= ? AND MH_CODE = ?"
                strSQL &= " Order by CLN_SLNO "
            End If
            AddParameter(com, PtNo)
            AddParameter(com, IpNo)
            ' MH_CODE comes from the "HoCode" session value, so this method needs an HTTP context
            ' with session state. If the key is missing, CStr yields Nothing, and AddParameter
            ' binds it as an empty string.
            AddParameter(com, CStr(Web.HttpContext.Current.Session("HoCode")))

            com.CommandText = strSQL
            ' DataTable.Load reads every row, and the Using block then closes the reader before
            ' the connection is closed.
            Using dr = com.ExecuteReader
                dt.Load(dr)
            End Using
            cnn.Close()
            Return dt
        Catch ex As Exception
            Dim objAppSettings1 As AppSettings = ObjAppSettings
            objAppSettings1.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, because failures are logged here rather than
            ' rethrown.
            Return Nothing
        Finally
            com.Dispose()
            cnn.Dispose()
        End Try

    End Function

End Class
