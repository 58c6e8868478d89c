' Toggles a procedure in a doctor's favourites by inserting or deleting one row. The doctor record
' is loaded by DoCode through DoctorDAL, then a per-doctor, per-hospital pharmacy setting decides
' whether a common procedure (CoCode) is shared at department level or kept per doctor. Without
' CoCode, the plain procedure (PdCode) goes to drprocedure. Mode "0" adds and any other value
' removes. The select and the chosen insert or delete share one connection and command, and the
' result is True only when both ran without an exception.
Imports System.Web

Partial Public Class InvestigationDAL

    ''' <summary>
    ''' Returns False, after logging, on any failure raised inside the Try block.
    ''' </summary>
    Public Function AddRemoveFavourites(ByVal PdCode As String, ByVal DoCode As String, ByVal Mode As String, Optional ByVal ConsultType As String = "O", Optional ByVal CoCode As String = "") As Boolean
        Dim ErrorLog As New AppSettings
        Dim sqlConn As New OleDb.OleDbConnection()
        Dim sqlComm As New OleDb.OleDbCommand()
        Dim oDocDto As New Cylaza.Sysatro.CAS.Core.DoctorDto
        Dim oDocDal As New DoctorDAL
        Dim objcri As New Cylaza.Sysatro.CAS.Core.Criteria
        Dim retval As Boolean
        Dim strSelectQuery As String = ""
        Dim strExeQuery As String = ""
        Dim DeptToShow As String = ""
        Try
            objcri.Add("DoCode", "=", DoCode, "")
            ' Only the first matching doctor is used; its department, speciality and user codes
            ' feed the later statements.
            oDocDto = oDocDal.GetDoctor(objcri)(0)
            sClinicalUser = ErrorLog.GetClinicalUser()
            sqlConn.ConnectionString = ErrorLog.GetConnectionString
            sqlConn.Open()
            sqlComm.Connection = sqlConn
            ' OleDb binds ? markers by position, not by the @ names, so parameters must be added
            ' in the marker order.
            strSelectQuery = "select PSC_DEPWISEFAVINSHOWALL from " & sClinicalUser & "pharmacysettings where do_code=? and PHC_MHCODE=?"
            sqlComm.CommandText = strSelectQuery
            sqlComm.Parameters.AddWithValue("@DoCode", oDocDto.DoCode & "")
            sqlComm.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")
            ' Appending "" turns a missing row or null column into an empty string, so any value
            ' other than Y sends common procedures to the per-doctor table.
            DeptToShow = sqlComm.ExecuteScalar() & ""
            ' Cleared so the select's two parameters do not shift the positions for the next
            ' statement.
            sqlComm.Parameters.Clear()

            ' Example: Mode "0", CoCode "C1" and setting "Y" insert C1 for the doctor's
            ' department; the same call with setting "N" inserts it for the doctor alone.
            If Mode = "0" Then
                If Not CoCode = "" And DeptToShow = "Y" Then
                    'to add common proc to department
                    strExeQuery = " Insert Into Commonproceduremast_Dept(Co_Code,Dp_Code,Dp_Status,Us_Code,Co_Eddate,MH_CODE) "
                    strExeQuery = strExeQuery & "values(?,?,"
                    strExeQuery = strExeQuery & "'Y',"
                    strExeQuery = strExeQuery & "?,"
                    strExeQuery = strExeQuery & "sysdate,?)"
                    sqlComm.Parameters.AddWithValue("@CoCode", CoCode & "")
                    ' The department comes from the doctor record, so every doctor in that
                    ' department shares this row.
                    sqlComm.Parameters.AddWithValue("@DpCode", oDocDto.DepartmentCode & "")
                    sqlComm.Parameters.AddWithValue("@UsCode", oDocDto.UserCode & "")
                    sqlComm.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")
                ElseIf Not CoCode = "" Then
                    'to add common proc to doc
                    strExeQuery = " Insert Into PROCDTEMPLATEDOCWISE(Co_Code,Do_Code,PDC_Status,Us_Code,PDD_EDDATE,MH_CODE) "
                    strExeQuery = strExeQuery & "values(?,?,"
                    strExeQuery = strExeQuery & "'Y',"
                    strExeQuery = strExeQuery & "?,"
                    strExeQuery = strExeQuery & "sysdate,?)"
                    sqlComm.Parameters.AddWithValue("@CoCode", CoCode & "")
                    sqlComm.Parameters.AddWithValue("@DoCode", oDocDto.DoCode & "")
                    sqlComm.Parameters.AddWithValue("@UsCode", oDocDto.UserCode & "")
                    sqlComm.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")
                Else
                    ' Rows here carry the doctor's department and speciality, but removal below
                    ' matches only doctor, procedure and consult type.
                    strExeQuery = " Insert into drprocedure(DP_CODE, " &
                                                                        "SP_CODE, " &
                                                                        "DO_CODE, " &
                                                                        "PD_CODE,DPC_CONSULTTYPE) " &
                                                               "values(?," &
                                                               "?," &
                                                               "?," &
                                                               "?," &
                                                               "?)"
                    sqlComm.Parameters.AddWithValue("@DpCode", oDocDto.DepartmentCode & "")
                    sqlComm.Parameters.AddWithValue("@SpCode", oDocDto.SpCode & "")
                    sqlComm.Parameters.AddWithValue("@DoCode", oDocDto.DoCode & "")
                    sqlComm.Parameters.AddWithValue("@PdCode", PdCode & "")
                    sqlComm.Parameters.AddWithValue("@ConsultType", ConsultType & "")
                End If
            Else
                ' Removal uses the same branch test as adding, so a setting change between the two
                ' calls would target the other table.
                If Not CoCode = "" And DeptToShow = "Y" Then
                    'to remove common procedure
                    strExeQuery = " delete from Commonproceduremast_Dept where DP_CODE=? and Co_Code=? and MH_CODE=?"
                    ' Deletes by department, so one doctor removing it removes it for the whole
                    ' department in that hospital.
                    sqlComm.Parameters.AddWithValue("@DpCode", oDocDto.DepartmentCode & "")
                    sqlComm.Parameters.AddWithValue("@CoCode", CoCode & "")
                    sqlComm.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")
                ElseIf Not CoCode = "" Then
                    'to remove for docwise
                    strExeQuery = " delete from PROCDTEMPLATEDOCWISE where DO_CODE=? and Co_Code=? and MH_CODE=?"
                    sqlComm.Parameters.AddWithValue("@DoCode", oDocDto.DoCode & "")
                    sqlComm.Parameters.AddWithValue("@CoCode", CoCode & "")
                    sqlComm.Parameters.AddWithValue("@HoCode", HttpContext.Current.Session("HoCode") & "")
                Else
                    strExeQuery = " delete from drprocedure where "
                    strExeQuery = strExeQuery & " DO_CODE=?"
                    ' ConsultType defaults to "O", so a removal must pass the same type the row
                    ' was added with.
                    strExeQuery = strExeQuery & "  and PD_CODE=? and DPC_CONSULTTYPE=?"
                    sqlComm.Parameters.AddWithValue("@DoCode", oDocDto.DoCode & "")
                    sqlComm.Parameters.AddWithValue("@PdCode", PdCode & "")
                    sqlComm.Parameters.AddWithValue("@ConsultType", ConsultType & "")
                End If
            End If
            sqlComm.CommandText = strExeQuery
            ' The affected row count is ignored; a delete that matches nothing still returns True.
            sqlComm.ExecuteNonQuery()
            sqlConn.Close()
            retval = True
        Catch ex As Exception
            ' Logs the class and method name, the message and the request URL, along with the
            ' exception itself.
            ErrorLog.SaveTextToFile(("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name), ex)
            retval = False
        Finally
            ' Disposing in Finally releases the connection even when an earlier step threw before
            ' the Close.
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
        Return retval
    End Function

End Class
