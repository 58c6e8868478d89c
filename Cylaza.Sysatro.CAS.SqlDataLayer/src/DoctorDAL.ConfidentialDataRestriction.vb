' Maintains and reads per-department lists of doctors whose consultation data is hidden, and looks
' up a doctor's special fee. SetConfidentialDataHidingDocList writes DOCTORHIDESETTINGS and its
' log table in one transaction, taking the acting user and hospital codes from the web session.
' GetDeptWiseConsultationDataRestrictedDoctors reads those rows back alongside the hospital's
' active doctors. All SQL uses positional ? placeholders filled through AddTextParameter, so each
' parameter must be added in the order its placeholder appears in the statement. The hide-settings
' tables are prefixed with the clinical-user value from AppSettings.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Web

Partial Public Class DoctorDAL

    ''' <summary>
    ''' Insert Hide Doctor into table DOCTORHIDESETTINGS
    ''' </summary>
    ''' <param name="_doCodeList">Codes of the doctors to hide</param>
    ''' <param name="_doCodeListCancel">Doctors whose hiding is cancelled</param>
    ''' <returns>Boolean</returns>
    Public Function SetConfidentialDataHidingDocList(ByVal _doCodeList As List(Of String), ByVal depCode As String, ByVal _doCodeListCancel As List(Of DoctorDto)) As Boolean
        ' Cancelled entries are handled first: each loses its DOCTORHIDESETTINGS row for depCode
        ' and gains a log row holding its original values. Each code in _doCodeList is then
        ' inserted, or updated when a row for that doctor and department already exists, which
        ' keeps the pair unique. A code repeated in the list finds the row inserted earlier in the
        ' same transaction and is updated instead. Empty lists commit nothing and return True, and
        ' any failure rolls back and returns False.
        Dim appSetting As New AppSettings
        Dim dbReader As OleDbDataReader
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim dbCommand As OleDbCommand = New OleDbCommand
        Dim recCount As Integer
        Dim sSqlStr As String = ""
        Dim sSqlStr1 As String = ""
        Dim sSqlStr2 As String = ""
        Dim dbTransaction As OleDbTransaction = Nothing
        Dim dt As New DataTable
        Try
            dbConnection.ConnectionString = appSetting.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            sClinicalUser = appSetting.GetClinicalUser
            dbTransaction = dbConnection.BeginTransaction()
            dbCommand.Transaction = dbTransaction

            For Each singleDoctor As DoctorDto In _doCodeListCancel

                ' Parameters are cleared before every statement because the command is reused and
                ' OleDb binds strictly by position.
                dbCommand.Parameters.Clear()
                sSqlStr2 = " DELETE "

                sSqlStr2 = sSqlStr2 + "FROM " + sClinicalUser + "doctorhidesettings "
                sSqlStr2 = sSqlStr2 + "WHERE do_code=? "
                sSqlStr2 = sSqlStr2 + "AND dp_code =? "
                AddTextParameter(dbCommand, singleDoctor.cancelDoCode)
                AddTextParameter(dbCommand, depCode)
                dbCommand.CommandText = sSqlStr2
                dbCommand.ExecuteNonQuery()

                dbCommand.Parameters.Clear()
                ' The log row records the current time, the acting user and hospital from the
                ' session, and the cancelled entry's original values from the DTO; it stores the
                ' DTO's cancelDepCode, whereas the deletion above matched on depCode.
                sSqlStr = "INSERT INTO " + sClinicalUser + "DOCTORHIDESETTINGSlog ( dld_logdate,dlc_uscode,dlc_mhcode,dlc_orgdocode,dlc_orgdpcode,dlc_orguscode,dld_orgentdate,dld_orgedtdate,dlc_orgmhcode ) VALUES "
                sSqlStr = sSqlStr & "( "
                sSqlStr = sSqlStr & " sysdate ,"
                sSqlStr = sSqlStr & " ?, "
                AddTextParameter(dbCommand, System.Web.HttpContext.Current.Session("UserCode"))
                sSqlStr = sSqlStr & " ?,"
                AddTextParameter(dbCommand, System.Web.HttpContext.Current.Session("HoCode"))
                sSqlStr = sSqlStr & " ? ,"
                AddTextParameter(dbCommand, singleDoctor.cancelDoCode)
                sSqlStr = sSqlStr & " ? ,"
                AddTextParameter(dbCommand, singleDoctor.cancelDepCode)
                sSqlStr = sSqlStr & " ? ,"
                AddTextParameter(dbCommand, singleDoctor.cancelUsCode)
                sSqlStr = sSqlStr & " TO_DATE (?, 'dd/mm/yyyy HH:MI:SS AM'),"
                ' The .NET pattern and the Oracle mask both use a 12-hour clock with an AM/PM
                ' marker, and InvariantCulture keeps that marker as AM or PM; an entry at 14:05:09
                ' is sent as 02:05:09 PM and stored back as 14:05:09.
                AddTextParameter(dbCommand, singleDoctor.cancelEntDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                sSqlStr = sSqlStr & " TO_DATE (?, 'dd/mm/yyyy HH:MI:SS AM'),"
                AddTextParameter(dbCommand, singleDoctor.cancelDhdEditDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                sSqlStr = sSqlStr & " ? )"
                AddTextParameter(dbCommand, singleDoctor.cancelDhcMhCode)

                dbCommand.CommandText = sSqlStr
                dbCommand.ExecuteNonQuery()
            Next
            sSqlStr1 = ""

            For Each singleDoctor As String In _doCodeList

                dbCommand.Parameters.Clear()
                sSqlStr1 = "SELECT COUNT(*) cnt "
                sSqlStr1 = sSqlStr1 + "FROM " + sClinicalUser + "doctorhidesettings "
                sSqlStr1 = sSqlStr1 + "WHERE do_code=? "
                sSqlStr1 = sSqlStr1 + "AND dp_code =? "
                AddTextParameter(dbCommand, singleDoctor)
                AddTextParameter(dbCommand, depCode)
                dbCommand.CommandText = sSqlStr1
                ' The count for this doctor and department decides between the insert and the
                ' update below.
                recCount = CInt(dbCommand.ExecuteScalar())

                dbCommand.Parameters.Clear()
                If recCount = 0 Then
                    ' A new row takes sysdate for both its entry and edit dates.
                    sSqlStr = "INSERT INTO " + sClinicalUser + "doctorhidesettings ( do_code, dp_code, us_code, ent_date, dhd_edtdate, dhc_mhcode ) VALUES "
                    sSqlStr = sSqlStr & "( "
                    sSqlStr = sSqlStr & " ? ,"
                    AddTextParameter(dbCommand, singleDoctor)
                    sSqlStr = sSqlStr & " ? ,"
                    AddTextParameter(dbCommand, depCode)
                    sSqlStr = sSqlStr & " ?, "
                    AddTextParameter(dbCommand, System.Web.HttpContext.Current.Session("UserCode"))
                    sSqlStr = sSqlStr & " sysdate ,"
                    sSqlStr = sSqlStr & " sysdate ,"
                    sSqlStr = sSqlStr & " ?)"
                    AddTextParameter(dbCommand, System.Web.HttpContext.Current.Session("HoCode"))
                    dbCommand.CommandText = sSqlStr
                    dbCommand.ExecuteNonQuery()
                Else
                    ' An existing row keeps its entry date; only its edit date, user and hospital
                    ' code are refreshed.
                    sSqlStr = ""
                    sSqlStr = "UPDATE " + sClinicalUser + "DOCTORHIDESETTINGS "
                    sSqlStr = sSqlStr & "SET dhd_edtdate  =sysdate ,"
                    sSqlStr = sSqlStr & " us_code   =? ,"
                    AddTextParameter(dbCommand, System.Web.HttpContext.Current.Session("UserCode"))
                    sSqlStr = sSqlStr & " dhc_mhcode   =? "
                    AddTextParameter(dbCommand, System.Web.HttpContext.Current.Session("HoCode"))
                    sSqlStr = sSqlStr & "WHERE do_code =? "
                    AddTextParameter(dbCommand, singleDoctor)
                    sSqlStr = sSqlStr & "AND DP_CODE   =? "
                    AddTextParameter(dbCommand, depCode)
                    dbCommand.CommandText = sSqlStr
                    dbCommand.ExecuteNonQuery()
                End If
            Next

            dbTransaction.Commit()
            Return True
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback errors are swallowed, so a failed rollback cannot escape the handler and
            ' the method still returns False.
            If dbTransaction IsNot Nothing Then
                Try
                    dbTransaction.Rollback()
                Catch
                End Try
            End If
            Return False

        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the selected department wise restricted doctors
    ''' </summary>
    ''' <returns>return doctors</returns>
    ''' <remarks>a datatable is returned</remarks>
    Public Function GetDeptWiseConsultationDataRestrictedDoctors(ByVal depCode As String, Optional ByVal filter As String = "") As DataTable
        ' Lists every active doctor of the session hospital, with speciality and department, plus
        ' five hide-setting columns read from DOCTORHIDESETTINGS for depCode. Each scalar subquery
        ' also requires the doctor's own department to equal the hide row's. The columns are
        ' therefore filled only for doctors in depCode that have a hide row, and are null for
        ' everyone else. They would fail if a doctor and department had two rows, which
        ' SetConfidentialDataHidingDocList avoids by updating existing rows.
        Dim appSetting As New AppSettings
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim dbCommand As OleDbCommand = New OleDbCommand
        Dim lUserGroup As New List(Of UserGroupDto)
        Dim sSqlStr As String = ""
        Dim dt As New DataTable
        Try
            dbConnection.ConnectionString = appSetting.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            sClinicalUser = appSetting.GetClinicalUser
            sSqlStr = "SELECT DOCTOR.DO_CODE DoCode, "
            sSqlStr += "  DOCTOR.DOC_NAME DocName , "
            sSqlStr += "  SPECIALITY.SP_CODE SpecCode, "
            sSqlStr += "  SPECIALITY.SPC_DESC SpecDesc, "
            sSqlStr += "  DEPARTMENT.dp_code DepCode, "
            sSqlStr += "  (SELECT 'Y' "
            sSqlStr += "  FROM " + sClinicalUser + "DOCTORHIDESETTINGS D "
            sSqlStr += "  WHERE D.dp_code         =? "
            ' Each subquery has its own ? for depCode, so the same value is added five times in
            ' order, followed by the hospital code for the last ?.
            AddTextParameter(dbCommand, depCode)
            sSqlStr += "  AND VW_DOCTOR.DO_CODE = D.do_code "
            sSqlStr += "  AND department.DP_CODE= D.DP_CODE "
            sSqlStr += "  ) ConsltDataRestricDocSelected, "
            sSqlStr += "  (SELECT D.us_code "
            sSqlStr += "  FROM " + sClinicalUser + "DOCTORHIDESETTINGS D "
            sSqlStr += "  WHERE D.dp_code         =? "
            AddTextParameter(dbCommand, depCode)
            sSqlStr += "  AND VW_DOCTOR.DO_CODE = D.do_code "
            sSqlStr += "  AND department.DP_CODE= D.DP_CODE "
            sSqlStr += "  ) us_code, "
            sSqlStr += "  (SELECT d.ent_date "
            sSqlStr += "  FROM " + sClinicalUser + "DOCTORHIDESETTINGS D "
            sSqlStr += "  WHERE D.dp_code         =? "
            AddTextParameter(dbCommand, depCode)
            sSqlStr += "  AND VW_DOCTOR.DO_CODE = D.do_code "
            sSqlStr += "  AND department.DP_CODE= D.DP_CODE "
            sSqlStr += "  ) entDate, "
            sSqlStr += "  (SELECT d.dhc_mhcode "
            sSqlStr += "  FROM " + sClinicalUser + "DOCTORHIDESETTINGS D "
            sSqlStr += "  WHERE D.dp_code         =? "
            AddTextParameter(dbCommand, depCode)
            sSqlStr += "  AND VW_DOCTOR.DO_CODE = D.do_code "
            sSqlStr += "  AND department.DP_CODE= D.DP_CODE "
            sSqlStr += "  ) DhcMhCode, "
            sSqlStr += "  (SELECT d.dhd_edtdate "
            sSqlStr += "  FROM " + sClinicalUser + "DOCTORHIDESETTINGS D "
            sSqlStr += "  WHERE D.dp_code         =? "
            AddTextParameter(dbCommand, depCode)
            sSqlStr += "  AND VW_DOCTOR.DO_CODE = D.do_code "
            sSqlStr += "  AND department.DP_CODE= D.DP_CODE "
            sSqlStr += "  ) DhdEditDate "
            sSqlStr += "FROM DOCTOR, "
            sSqlStr += "  SPECIALITY, "
            sSqlStr += "  DEPARTMENT, "
            sSqlStr += "  VW_DOCTOR "
            sSqlStr += "WHERE DOCTOR.SP_CODE    = SPECIALITY.SP_CODE "
            sSqlStr += "AND SPECIALITY.DP_CODE  =DEPARTMENT.DP_CODE "
            sSqlStr += "AND VW_DOCTOR.DOC_STATUS='Y' "
            sSqlStr += "AND VW_DOCTOR.do_code   =doctor.do_code "
            sSqlStr += "AND vw_doctor.mh_code =? "
            AddTextParameter(dbCommand, System.Web.HttpContext.Current.Session("HoCode"))

            ' The filter is appended as written after the hospital condition, so it must start
            ' with its own AND and contain no placeholders, since no parameters are added for it.
            If filter.Length > 0 Then
                sSqlStr += "  " + filter
            End If

            ' Oracle puts nulls last in ascending order, so doctors flagged 'Y' come first and the
            ' rest follow, each group sorted by name.
            sSqlStr += "ORDER BY ConsltDataRestricDocSelected, DOCTOR.DOC_NAME "

            dbCommand.CommandText = sSqlStr
            Using dbreader As OleDbDataReader = dbCommand.ExecuteReader()
                dt.Load(dbreader)
            End Using

            dbConnection.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the save method, this one rethrows after logging, wrapping the original
            ' exception.
            Throw New Exception("Failed to GetDeptWiseConsultationDataRestrictedDoctors.", ex)
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Get Special Fee For a Doctor having selected Scheme
    ''' </summary>
    ''' <param name="docode">docode</param>
    ''' <param name="schemecode">schemecode</param>
    ''' <returns>specalfee</returns>
    ''' <remarks>double is return</remarks>

    Public Function GetSpecialFeeForDoctors(ByVal docode As String, ByVal hocode As String, ByVal schemecode As String) As Double
        ' With no scheme, the fee comes from DOCTOR_MULTI for the doctor and hospital. With a
        ' scheme, the Schemeopdocfee row is used whenever one exists, even if its fee is 0, and
        ' DOCTOR_MULTI is read only when no such row exists. When the DOCTOR_MULTI row is missing,
        ' ExecuteScalar returns Nothing, which CDbl turns into 0. A null schemecode fails at Trim
        ' and is rethrown wrapped.
        Dim appSetting As New AppSettings
        Dim dbReader As OleDbDataReader
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim dbCommand As OleDbCommand = New OleDbCommand
        Dim splFee As Double
        Dim sSqlStr As String = ""
        Dim dt As New DataTable
        Try
            dbConnection.ConnectionString = appSetting.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' A blank or whitespace-only scheme code is treated the same as no scheme.
            If schemecode.Trim() = "" Then
                sSqlStr = "Select nvl(DON_SPLFEE,0) from DOCTOR_MULTI where DO_CODE=? and mh_code=?"
                dbCommand.Parameters.Clear()
                AddTextParameter(dbCommand, docode)
                AddTextParameter(dbCommand, hocode)
                dbCommand.CommandText = sSqlStr
                splFee = CDbl(dbCommand.ExecuteScalar())
            Else
                sSqlStr = "select nvl(SDN_SPECIALFEE,0) splfee from Schemeopdocfee where DO_CODE=? and SC_Code=? and DOC_MHCODE=?"
                dbCommand.Parameters.Clear()
                AddTextParameter(dbCommand, docode)
                AddTextParameter(dbCommand, schemecode)
                AddTextParameter(dbCommand, hocode)
                dbCommand.CommandText = sSqlStr
                dbReader = dbCommand.ExecuteReader
                Using dbReader
                    dt.Load(dbReader)
                End Using
                If dt.Rows.Count > 0 Then
                    ' Val parses the leading numeric part of the text, so "150.5" gives 150.5 and
                    ' a non-numeric value gives 0; only the first matching row is read.
                    If Val(dt.Rows(0).Item("splFee").ToString()) = 0 Then
                        splFee = 0
                    Else
                        splFee = Val(dt.Rows(0).Item("splFee").ToString())
                    End If
                Else
                    sSqlStr = "Select nvl(DON_SPLFEE,0) from DOCTOR_MULTI where DO_CODE=? and mh_code=?"
                    dbCommand.Parameters.Clear()
                    AddTextParameter(dbCommand, docode)
                    AddTextParameter(dbCommand, hocode)
                    dbCommand.CommandText = sSqlStr
                    splFee = CDbl(dbCommand.ExecuteScalar())
                End If
            End If
            dbConnection.Close()
            Return splFee
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to GetSpecialFeeForDoctors.", ex)
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds a positional text parameter; a missing value is passed as NULL
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal command As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            command.Parameters.AddWithValue("?", DBNull.Value)
        Else
            ' Every value is sent as text through ToString, which is why date values are formatted
            ' beforehand and converted by TO_DATE in the SQL.
            command.Parameters.AddWithValue("?", value.ToString())
        End If
    End Sub

End Class
