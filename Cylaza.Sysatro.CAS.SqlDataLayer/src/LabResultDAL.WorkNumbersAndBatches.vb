' Handles worklist numbering and the lookup lists used around it, with each method opening its own
' OLE DB connection from the AppSettings connection string. UpdateWorkNumbers stamps worklist
' numbers on test result rows, records one WORKLISTGENERATION batch row, and moves the work
' group's last number, all inside one transaction. GetBatchesForPrintSelection reads those batches
' back by joining TESTRESULT.TSC_WLCSLNO to WLC_SLNO. The three readers build a SELECT whose
' positional "?" parameters are added in the same order as their placeholders, load it into a
' DataTable, and return Nothing after logging on failure. All four methods log through
' SaveTextToFile with HttpContext.Current.Request.RawUrl, so the error path reads the current
' request.
Imports Cylaza.Sysatro.CAS.Core

Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Globalization
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns True only when every update, the insert and the counter update have all been
    ''' committed together, and False after a rollback and a log entry; firstno and lastno are
    ''' stored as text, exactly as given.
    ''' </summary>
    Public Function UpdateWorkNumbers(ByVal _LabResultWorkListDto As LabResultWorkListDto, _
                                        ByVal firstno As Integer, ByVal lastno As Integer, _
                                        ByVal outLet As String, ByVal MHcode As String) As Boolean

        Dim objAppSettings As New AppSettings
        Dim objOleDbConnection As New System.Data.OleDb.OleDbConnection
        Dim objOleDbCommand As New System.Data.OleDb.OleDbCommand
        Dim objOleDbTransaction As System.Data.OleDb.OleDbTransaction = Nothing
        Dim objClassDbFunctions As New ClassDbFunctions
        Dim sSqlQuery As String = ""
        Dim sGroup As String = ""
        Try

            objOleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            objOleDbConnection.Open()

            objOleDbCommand.Connection = objOleDbConnection
            ' One transaction covers all three steps, so a failure in any of them leaves
            ' TESTRESULT, WORKLISTGENERATION and WORKGROUPMAST unchanged.
            objOleDbTransaction = objOleDbConnection.BeginTransaction()
            objOleDbCommand.Transaction = objOleDbTransaction

            Dim datetimeNow As DateTime = DateTime.Now
            ' Each list entry updates the test result rows that match its sub procedure, bill
            ' serial, bill detail serial and procedure group; an empty list skips straight to the
            ' insert with an empty group code.
            For Each _LabResultWorkListInfo As LabResultWorkListInfo In _LabResultWorkListDto.WorkNumList

                sSqlQuery = "UPDATE TESTRESULT "
                sSqlQuery = sSqlQuery & "SET TSC_WORKLISTNO = ?, "
                sSqlQuery = sSqlQuery & "WG_CODE = ?, TSC_WLCSLNO = ? "
                sSqlQuery = sSqlQuery & "WHERE     TSC_PDCODESUB = ? "
                sSqlQuery = sSqlQuery & "AND BMC_SLNO = ? "
                sSqlQuery = sSqlQuery & "AND BMC_CNT = ? "
                sSqlQuery = sSqlQuery & "AND PD_CODE = ? "

                objOleDbCommand.CommandText = sSqlQuery
                ' The same command object is reused for every statement, and OLE DB binds "?" by
                ' position, so the old values must be cleared and the new ones added in
                ' placeholder order.
                objOleDbCommand.Parameters.Clear()
                objOleDbCommand.Parameters.AddWithValue("?", If(_LabResultWorkListInfo.WorkNum, ""))
                objOleDbCommand.Parameters.AddWithValue("?", If(_LabResultWorkListInfo.WorkGroupCode, ""))
                ' Every row gets the DTO's single SerialNo, which is also the WLC_SLNO inserted
                ' below; this shared value is what ties the rows to their batch.
                objOleDbCommand.Parameters.AddWithValue("?", If(_LabResultWorkListDto.SerialNo, ""))
                objOleDbCommand.Parameters.AddWithValue("?", If(_LabResultWorkListInfo.SubProcedure, ""))
                objOleDbCommand.Parameters.AddWithValue("?", If(_LabResultWorkListInfo.BillSerail, ""))
                objOleDbCommand.Parameters.AddWithValue("?", If(_LabResultWorkListInfo.BillDetailSerial, ""))
                objOleDbCommand.Parameters.AddWithValue("?", If(_LabResultWorkListInfo.ProcedureGroup, ""))
                objOleDbCommand.ExecuteNonQuery()
                ' sGroup keeps the first non-empty WorkGroupCode, because Len of Nothing is 0;
                ' with codes Nothing, "HB", "CH" it ends as "HB", and later codes are never
                ' checked against it.
                If Len(sGroup) = 0 Then
                    sGroup = _LabResultWorkListInfo.WorkGroupCode
                End If
            Next

            ' The batch row gets the database's sysdate and the fixed status 'P', and records the
            ' range firstno to lastno for the group found above.
            sSqlQuery = "INSERT INTO WORKLISTGENERATION (WLC_MHCODE, "

            sSqlQuery = sSqlQuery & "WLC_SLNO, "
            sSqlQuery = sSqlQuery & "WLD_DATE, "
            sSqlQuery = sSqlQuery & "WLC_WGCODE, "
            sSqlQuery = sSqlQuery & "WLC_WORKLISTNOFROM, "
            sSqlQuery = sSqlQuery & "WLC_WORKLISTNOTO, "
            sSqlQuery = sSqlQuery & "WLC_STATUS, "
            sSqlQuery = sSqlQuery & "US_CODE) "

            sSqlQuery = sSqlQuery & "VALUES (?, "
            sSqlQuery = sSqlQuery & "?, "
            sSqlQuery = sSqlQuery & " sysdate, "
            sSqlQuery = sSqlQuery & "?, "
            sSqlQuery = sSqlQuery & "?, "
            sSqlQuery = sSqlQuery & "?, "
            sSqlQuery = sSqlQuery & "'P', "
            sSqlQuery = sSqlQuery & "?) "
            objOleDbCommand.CommandText = sSqlQuery
            objOleDbCommand.Parameters.Clear()
            objOleDbCommand.Parameters.AddWithValue("?", If(_LabResultWorkListDto.MHcode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(_LabResultWorkListDto.SerialNo, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(sGroup, ""))
            objOleDbCommand.Parameters.AddWithValue("?", firstno.ToString)
            objOleDbCommand.Parameters.AddWithValue("?", lastno.ToString)
            objOleDbCommand.Parameters.AddWithValue("?", If(_LabResultWorkListDto.UserCode, ""))
            objOleDbCommand.ExecuteNonQuery()

            ' The work group's last number becomes lastno; the row is matched on the MHcode and
            ' outLet arguments and not on the DTO's MHcode.
            sSqlQuery = "UPDATE WORKGROUPMAST "
            sSqlQuery = sSqlQuery & "SET WGN_LASTNO = ? "
            sSqlQuery = sSqlQuery & "WHERE WG_CODE = ? AND MH_CODE = ? " & _
                                    "AND OU_CODE = ? "
            objOleDbCommand.CommandText = sSqlQuery
            objOleDbCommand.Parameters.Clear()
            objOleDbCommand.Parameters.AddWithValue("?", lastno.ToString)
            objOleDbCommand.Parameters.AddWithValue("?", If(sGroup, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(MHcode, ""))
            objOleDbCommand.Parameters.AddWithValue("?", If(outLet, ""))
            objOleDbCommand.ExecuteNonQuery()

            objOleDbTransaction.Commit()
            objOleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing when opening the connection failed, and then there
            ' is nothing to roll back.
            If objOleDbTransaction IsNot Nothing Then
                If objOleDbTransaction IsNot Nothing Then objOleDbTransaction.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Disposing the connection also closes it when an exception skipped the Close call.
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row for each distinct pairing of a batch with a sub test on it, along with the
    ''' work group, user, procedure group and test names; each filter is added only when its
    ''' argument is set, and rows are sorted newest batch first.
    ''' </summary>
    Public Function GetBatchesForPrintSelection(ByVal MHcode As String, ByVal frmDT As Date,
                                                    ByVal toDT As Date, ByVal workgroup As String, _
                                                    ByVal Tests As String, Optional ByVal _filter As String = "") As DataTable
        Dim objAppsettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sSqlQuery As String = ""
        Dim sOrderBy As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            objOleDbConnection.Open()
            ' This sets the shared sClinicalUser field, which the query below does not use.
            sClinicalUser = objAppsettings.GetClinicalUser()
            objOleDbCommand.Connection = objOleDbConnection

            sSqlQuery = "SELECT distinct WG.WLC_MHCODE, "
            sSqlQuery = sSqlQuery & "WG.WLC_SLNO, "
            sSqlQuery = sSqlQuery & "WG.WLD_DATE, "
            sSqlQuery = sSqlQuery & "WG.WLC_WGCODE, "
            sSqlQuery = sSqlQuery & "WG.WLC_WORKLISTNOFROM, "
            sSqlQuery = sSqlQuery & "WG.WLC_WORKLISTNOTO, "
            sSqlQuery = sSqlQuery & "WG.WLC_STATUS, "
            sSqlQuery = sSqlQuery & "WG.US_CODE, "
            sSqlQuery = sSqlQuery & "WM.WGC_DESC, "
            sSqlQuery = sSqlQuery & "WM.WGC_STARTCHAR,  "
            sSqlQuery = sSqlQuery & "UR.USC_NAME," & "PROGROUP.PGC_DESC ," & "T.PG_CODE,  " & "T.TSC_PDCODESUB, "
            sSqlQuery = sSqlQuery & "(select prodescription.PDC_DESC from prodescription where prodescription.PD_CODE=T.TSC_PDCODESUB) TestName "
            sSqlQuery = sSqlQuery & "FROM WORKLISTGENERATION WG, WORKGROUPMAST WM, Users UR, testresult T,PROGROUP "
            sSqlQuery = sSqlQuery & "WHERE (WG.WLC_WGCODE = WM.WG_CODE) " & " "
            sSqlQuery = sSqlQuery & "AND (T.TSC_WLCSLNO = WG.WLC_SLNO) "
            sSqlQuery = sSqlQuery & "AND (WG.US_CODE=UR.US_CODE) AND T.PG_CODE=PROGROUP.PG_CODE "

            ' Each parameter is added right after its placeholder is appended, which keeps the
            ' positional order correct whichever filters are skipped.
            If Len(MHcode) > 0 Then
                sSqlQuery = sSqlQuery & " AND (WG.WLC_MHCODE = ?) "
                objOleDbCommand.Parameters.AddWithValue("?", MHcode)
            End If

            ' CDate(Nothing) is the default date, so the range applies only when both dates are
            ' given; it spans whole days, from 00:00:00 on frmDT to 23:59:59 on toDT, and the
            ' invariant culture keeps the text in the dd/MM/yyyy mask.
            If frmDT <> CDate(Nothing) And toDT <> CDate(Nothing) Then
                sSqlQuery = sSqlQuery & "AND (WG.WLD_DATE >= " & "TO_DATE ('" & _
                        frmDT.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00 ', " & _
                        " 'dd/MM/yyyy hh24:mi:ss') "
                sSqlQuery = sSqlQuery & "AND WG.WLD_DATE <= " & "TO_DATE ('" & _
                        toDT.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59 ', " & _
                        " 'dd/MM/yyyy hh24:mi:ss')) "
            End If

            If Len(workgroup) > 0 Then
                sSqlQuery = sSqlQuery & "AND (WG.WLC_WGCODE = ?) "
                objOleDbCommand.Parameters.AddWithValue("?", workgroup)
            End If

            ' One "?" is generated per comma-separated code, so "A,B,C" gives IN (?,?,?) bound to
            ' A, B and C; only the whole string is trimmed, so "A, B" binds " B" with its space.
            If Len(Tests) > 0 Then
                Dim sTestCodes() As String = Tests.Trim().Split(","c)
                sSqlQuery = sSqlQuery & "AND (T.TSC_PDCODESUB IN (" & String.Join(",", Enumerable.Repeat("?", sTestCodes.Length)) & ")) "
                For Each sTestCode As String In sTestCodes
                    objOleDbCommand.Parameters.AddWithValue("?", sTestCode)
                Next
            End If

            ' _filter is appended as SQL text with no parameters, so it has to begin with its own
            ' AND and end with a space, because "order by" follows directly.
            If _filter.Trim().Length > 0 Then
                sSqlQuery = sSqlQuery & _filter
            End If

            sSqlQuery = sSqlQuery & "order by WG.WLD_DATE desc"

            objOleDbCommand.CommandText = sSqlQuery
            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(objOleDbDataReader)
            End Using
            objOleDbConnection.Close()
            Return dt
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active technicians, those with LTC_STATUS 'Y', sorted by name, and returns Nothing
    ''' after logging on failure.
    ''' </summary>
    Public Function GetLabTechnician(Optional ByVal _FIlter As String = "", Optional ByVal LT_CODE As String = "") As DataTable
        Dim objAppsettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sSqlQuery As String = ""
        Dim sOrderBy As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            objOleDbConnection.Open()
            ' This also sets the shared sClinicalUser field, although the query here does not use
            ' it.
            sClinicalUser = objAppsettings.GetClinicalUser()
            objOleDbCommand.Connection = objOleDbConnection


            sSqlQuery = "     SELECT LTC_DESC, LT_CODE, LTC_DESG,LTC_QUALIFICATION, LTC_REGNO "
            sSqlQuery = sSqlQuery & "     FROM(LABTECHNICIAN)"
            sSqlQuery = sSqlQuery & "  WHERE LABTECHNICIAN.LTC_STATUS = 'Y' "

            ' Both sides are uppercased and the filter is wrapped in %, so "ann" matches "JOANNA";
            ' a Nothing argument throws at Trim and ends in the Nothing return.
            If _FIlter.Trim().Length > 0 Then
                sSqlQuery = sSqlQuery & " and upper(LABTECHNICIAN.LTC_DESC) like ?"
                objOleDbCommand.Parameters.AddWithValue("?", "%" & UCase(_FIlter.Trim()) & "%")
            End If

            ' The code filter is an exact match, and its parameter comes after the name filter's
            ' parameter, matching the placeholder order.
            If LT_CODE.Trim().Length > 0 Then
                sSqlQuery = sSqlQuery & " and LT_CODE=?"
                objOleDbCommand.Parameters.AddWithValue("?", LT_CODE.Trim())
            End If

            sSqlQuery = sSqlQuery & " ORDER BY LABTECHNICIAN.LTC_DESC ASC"

            objOleDbCommand.CommandText = sSqlQuery
            Using objOleDbDataReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(objOleDbDataReader)
            End Using
            objOleDbConnection.Close()
            Return dt
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active doctors whose department type is DocType and whose name contains SearchVal,
    ''' with the salutation alias prefixed and 'Dr.' used when there is none; an empty SearchVal
    ''' gives "%%", which matches every non-null name.
    ''' </summary>
    Public Function GetApprovedDoctorByType(ByVal DocType As String, ByVal HoCode As String, Optional ByVal SearchVal As String = "", Optional ByVal SelDocCode As String = "") As DataTable
        Dim dt As New DataTable
        Dim objAppsettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim sSqlQuery As String = ""
        Try
            objOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            sSqlQuery = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            objOleDbCommand.CommandText = sSqlQuery
            ' ExecuteScalar returns the first row's flag, and Convert.ToString turns a missing row
            ' or a null into an empty string, which takes the Else branch.
            Dim ASDL As Object = Convert.ToString(objOleDbCommand.ExecuteScalar)

            ' The "Y" branch lists the doctors linked to hospital HoCode through DOCTOR_MULTI,
            ' using that table's status and adding speciality and mobile, and binds three
            ' parameters; the other branch uses DOCTOR's own status and binds two, with HoCode
            ' ignored.
            If ASDL = "Y" Then
                sSqlQuery = "SELECT DOCTOR.DO_CODE,INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR.DOC_NAME) DOC_NAME,INITCAP(SPECIALITY.SPC_DESC) SPECIALITY,DOCTOR.DOC_MOBILE "
                sSqlQuery = sSqlQuery & "  FROM  DOCTOR,SPECIALITY,DOCTOR_MULTI ,SALUTATION,DEPARTMENT "
                sSqlQuery = sSqlQuery & "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                sSqlQuery = sSqlQuery & "          AND DOCTOR.DO_CODE=DOCTOR_MULTI.DO_CODE "
                ' The (+) outer join keeps doctors who have no salutation row, and for them NVL
                ' supplies 'Dr.'.
                sSqlQuery = sSqlQuery & "AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
                sSqlQuery = sSqlQuery & "          AND DOCTOR_MULTI.MH_CODE=? "
                objOleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
                sSqlQuery = sSqlQuery & "          AND DEPARTMENT.DP_CODE=SPECIALITY.DP_CODE  "
                sSqlQuery = sSqlQuery & "          AND DEPARTMENT.DPC_DPTYPE=? "
                objOleDbCommand.Parameters.AddWithValue("?", If(DocType, ""))
                sSqlQuery = sSqlQuery & "          AND  DOCTOR_MULTI.DOC_STATUS='Y' "
                sSqlQuery = sSqlQuery & "          AND (DOC_NAME LIKE ?)"
                objOleDbCommand.Parameters.AddWithValue("?", "%" & SearchVal & "%")
                sSqlQuery = sSqlQuery & "  ORDER BY  DOC_NAME ASC "
            Else
                sSqlQuery = "SELECT  DO_CODE,INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR.DOC_NAME) DOC_NAME,SPC_TYPE  "
                sSqlQuery = sSqlQuery & "  FROM  DOCTOR,SPECIALITY,SALUTATION,DEPARTMENT  "
                sSqlQuery = sSqlQuery & "    WHERE   DEPARTMENT.DP_CODE=SPECIALITY.DP_CODE  "
                sSqlQuery = sSqlQuery & "          AND DEPARTMENT.DPC_DPTYPE=? "
                objOleDbCommand.Parameters.AddWithValue("?", If(DocType, ""))
                sSqlQuery = sSqlQuery & "  AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE "
                sSqlQuery = sSqlQuery & "AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
                sSqlQuery = sSqlQuery & "  AND  DOC_STATUS='Y' "
                sSqlQuery = sSqlQuery & " AND (DOC_NAME LIKE ?)"
                objOleDbCommand.Parameters.AddWithValue("?", "%" & SearchVal & "%")
                sSqlQuery = sSqlQuery & "  ORDER BY  DOC_NAME ASC "
            End If

            objOleDbCommand.CommandText = sSqlQuery
            Using objSQLdb As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(objSQLdb)
            End Using

            Return dt
        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' No explicit Close is called on the success path, so this Dispose is what closes the
            ' connection after the rows are loaded.
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

End Class
