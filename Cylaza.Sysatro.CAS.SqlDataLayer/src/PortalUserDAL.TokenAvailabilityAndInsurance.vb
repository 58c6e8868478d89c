' Data-access routines for the portal, each opening its own OLE DB connection from the AppSettings
' connection string, building Oracle SQL by string concatenation with single quotes doubled, and
' disposing the command and connection in Finally. Read methods load results into a DataTable.
' Write methods run inside a transaction that commits only after every statement succeeds. On an
' exception, every method logs the method name, message and request URL through SaveTextToFile,
' then returns a fallback (1, False or Nothing) instead of rethrowing. UpdateInsurance and
' UpdatePortalInsurance both write PORTALPATIENTS.PIC_SLNO, which links a portal user to a
' PORTALINSURANCE serial that GetInsuranceDetails later joins on.
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PortalUserDAL

    Public Function CheckTokenAvailability(ByVal dAppDate As DateTime, ByVal DoCode As String, ByVal SessionCode As String, ByVal MhCode As String, ByVal UserCode As String, ByVal I As Integer) As Integer
        Dim objAppSettings As New AppSettings
        Dim cnDC As New System.Data.OleDb.OleDbConnection
        Dim cmDC As New System.Data.OleDb.OleDbCommand
        Dim adoread As System.Data.OleDb.OleDbDataReader
        Dim dRow As System.Data.DataRow
        Dim dt As DataTable = New DataTable
        Dim dTime As DateTime
        Dim drd As DataRow
        Dim iCount As Integer
        Dim sSql As String = ""
        Dim sSqlBlock As String = ""
        Try
            cnDC.ConnectionString = objAppSettings.GetConnectionString()
            cnDC.Open()
            cmDC.Connection = cnDC

            sSql = " SELECT count(BK_SLNO) TOKENCOUNT "
            sSql = sSql + "  FROM ADVBOOKBLCK "
            sSql = sSql + " WHERE     DO_CODE = '" & Replace(DoCode, "'", "''") & "' "
            sSql = sSql + "       AND CS_CODE = '" & Replace(SessionCode, "'", "''") & "' "
            ' The BETWEEN spans midnight to 23:59:59 of dAppDate's day, so a PTD_DATE with any
            ' time on that day matches.
            sSql = sSql + "       AND PTD_DATE between TO_DATE ('" & New ClassDbFunctions().GetDateString(dAppDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            sSql = sSql + "       AND TO_DATE ('" & New ClassDbFunctions().GetDateString(dAppDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            sSql = sSql + "       AND DON_TOKEN = " & I.ToString() & " "
            sSql = sSql + "       AND MH_CODE = '" & Replace(MhCode, "'", "''") & "' "
            ' NVL makes a null ADC_CANCEL count as not cancelled, so only rows explicitly set to a
            ' value other than 'N' are excluded.
            sSql = sSql + "       AND NVL(ADC_CANCEL,'N')='N' "

            cmDC.CommandText = sSql
            Dim objcount As Object = cmDC.ExecuteScalar()
            ' objcount is an Object holding the count, so this comparison relies on late-bound
            ' numeric conversion.
            If objcount = 0 Then
                sSqlBlock = " SELECT count(BK_SLNO) TOKENCOUNT "
                sSqlBlock = sSqlBlock + "  FROM ADVBOOKBLCK "
                sSqlBlock = sSqlBlock + " WHERE     DO_CODE = '" & Replace(DoCode, "'", "''") & "' "
                sSqlBlock = sSqlBlock + "       AND CS_CODE = '" & Replace(SessionCode, "'", "''") & "' "
                sSqlBlock = sSqlBlock + "       AND PTD_DATE between TO_DATE ('" & New ClassDbFunctions().GetDateString(dAppDate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
                sSqlBlock = sSqlBlock + "       AND TO_DATE ('" & New ClassDbFunctions().GetDateString(dAppDate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sSqlBlock = sSqlBlock + "       AND DON_TOKEN = " & I.ToString() & " "
                sSqlBlock = sSqlBlock + "       AND MH_CODE = '" & Replace(MhCode, "'", "''") & "' "
                ' Subtracting Oracle dates gives days, and multiplying by 1440 gives minutes. A
                ' DOD_EDDATE 3 minutes ago gives 3 <= 5 and is counted, while one 6 minutes ago is
                ' not. This query has no ADC_CANCEL filter, so recently edited rows count whatever
                ' their cancel flag.
                sSqlBlock = sSqlBlock + "       AND (sysdate- DOD_EDDATE) * 1440 <= 5"

                cmDC.CommandText = sSqlBlock
                objcount = cmDC.ExecuteScalar()
            End If

            If objcount = 0 Then
                sSql = " SELECT  count(APN_FROMTOKEN) cnt "
                sSql = sSql & "  FROM AppBlock "
                ' This date window is built with InvariantCulture formatting rather than
                ' GetDateString, but it covers the same whole day as the ADVBOOKBLCK queries.
                sSql = sSql & "  where DO_CODE ='" & Replace(DoCode, "'", "''") & "' and APD_DATE between to_date('" & dAppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sSql = sSql & "  and to_date('" & dAppDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  And APC_CANCELED = 'N'"
                sSql = sSql & "  and MH_CODE='" & Replace(MhCode, "'", "''") & "'  AND CS_CODE = '" & Replace(SessionCode, "'", "''") & "' and "
                ' The range test is inclusive at both ends. With I = 7, a block 5..10 matches,
                ' while 8..12 does not.
                sSql = sSql & " " & I & " >=  APN_FROMTOKEN and "
                sSql = sSql & " " & I & " <= APN_TOTOKEN "
                cmDC.CommandText = sSql
                objcount = cmDC.ExecuteScalar()
            End If

            cnDC.Close()
            ' CInt converts the scalar count. Zero means none of the queries found a matching row.
            Return CInt(objcount)
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An error returns 1, which callers cannot tell apart from one matching row.
            Return 1
        Finally
            cmDC.Dispose()
            cnDC.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks the portal user's mobile number verified and activates the account in one transaction.
    ''' </summary>
    Public Function UpdateMobileVerfication(ByVal PunCode As Long) As Boolean
        Dim trnDc As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim cnDC As New System.Data.OleDb.OleDbConnection
        Dim cmDC As New System.Data.OleDb.OleDbCommand
        Dim ssql As String = ""
        Try
            cnDC.ConnectionString = objAppSettings.GetConnectionString()
            cnDC.Open()
            cmDC.Connection = cnDC
            trnDc = cnDC.BeginTransaction
            cmDC.Transaction = trnDc
            ' PunCode is a Long, so it is concatenated unquoted. The row count is not checked, so
            ' a PUN_SLNO with no row still returns True.
            ssql = "Update PORTALUSER set PUC_MOBILENOVERIFIED='Y',PUN_ACTIVE=1 where PUN_SLNO=" & PunCode
            cmDC.CommandText = ssql
            cmDC.ExecuteNonQuery()
            trnDc.Commit()
            cnDC.Close()
            Return True
        Catch ex As Exception
            ' trnDc is still Nothing when the failure happens before BeginTransaction, for example
            ' in Open, so the guard avoids a second exception.
            If trnDc IsNot Nothing Then trnDc.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmDC.Dispose()
            cnDC.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the OTPSERVICEURL paramvalue row or rows of eclaimsettings for the given ESC_MHCODE.
    ''' An unknown code gives an empty table, while an error gives Nothing, so callers must check
    ''' for both.
    ''' </summary>
    Public Function GetSMSGRL(ByVal hocode As String, Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cnDC As New System.Data.OleDb.OleDbConnection
        Dim cmDC As New System.Data.OleDb.OleDbCommand
        Dim dRow As System.Data.DataRow
        Dim lUserGrpList As New List(Of UserGroupDto)
        Dim dTable As New DataTable
        Dim ssql As String = ""
        Try
            cnDC.ConnectionString = objAppSettings.GetConnectionString()
            cnDC.Open()
            cmDC.Connection = cnDC
            ssql = " Select paramvalue From eclaimsettings Where paramid = 'OTPSERVICEURL' AND ESC_MHCODE='" & Replace(hocode, "'", "''") & "' "
            cmDC.CommandText = ssql
            Using adoread = cmDC.ExecuteReader
                dTable.Load(adoread)
            End Using
            cnDC.Close()
            Return dTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmDC.Dispose()
            cnDC.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the doctor's profile text and image path with trimmed values. Because both
    ''' default to "", calling with only docode blanks both columns.
    ''' </summary>
    Public Function UpdateProfile(ByVal docode As String, Optional ByVal profile As String = "", Optional ByVal imgurl As String = "") As Boolean
        Dim trnDc As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim cnDC As New System.Data.OleDb.OleDbConnection
        Dim cmDC As New System.Data.OleDb.OleDbCommand
        Dim ssql As String = ""
        Try
            cnDC.ConnectionString = objAppSettings.GetConnectionString()
            cnDC.Open()
            cmDC.Connection = cnDC
            trnDc = cnDC.BeginTransaction
            cmDC.Transaction = trnDc
            ssql = "Update doctor  set doc_profile='" & profile.Trim().Replace("'", "''") & "',doc_imagepath ='" & imgurl.Trim().Replace("'", "''") & "' where do_code='" & Replace(docode, "'", "''") & "'"
            cmDC.CommandText = ssql
            cmDC.ExecuteNonQuery()
            trnDc.Commit()
            cnDC.Close()
            Return True
        Catch ex As Exception
            If trnDc IsNot Nothing Then trnDc.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmDC.Dispose()
            cnDC.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Reads the doctor's image path, profile and specialty description for display.
    ''' </summary>
    Public Function GetUploadedData(ByVal docode As String) As DataTable
        Dim trnDc As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim cnDc As New System.Data.OleDb.OleDbConnection
        Dim cmDC As New System.Data.OleDb.OleDbCommand
        Dim dtable As New DataTable
        Dim ssql As String = ""
        ' The connection is opened before Try, so a connection failure reaches the caller as an
        ' exception instead of being logged and returning Nothing.
        cnDc.ConnectionString = objAppSettings.GetConnectionString()
        cnDc.Open()
        cmDC.Connection = cnDc
        Try
            Dim iCnt As Integer = 0
            ssql = " SELECT doc_imagepath ,doc_profile, initcap(SPECIALITY.SPC_DESC) SPC_DESC  "
            ssql = ssql + "  FROM doctor,SPECIALITY  "
            ssql = ssql + " WHERE do_code = '" & Replace(docode, "'", "''") & "'  "
            ' The Oracle (+) outer join keeps the doctor row when no SPECIALITY matches, with
            ' SPC_DESC then null.
            ssql = ssql + " AND doctor.SP_CODE=SPECIALITY.SP_CODE(+) "
            cmDC.CommandText = ssql
            Using adoread = cmDC.ExecuteReader
                dtable.Load(adoread)
            End Using
            cnDc.Close()
            Return dtable
        Catch ex As Exception
            If trnDc IsNot Nothing Then trnDc.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmDC.Dispose()
            cnDc.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists active insurers. Rows with a null PIC_STATUS are treated as 'N' and left out.
    ''' </summary>
    Public Function GetInsurance() As DataTable
        Dim trnDc As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim cnDc As New System.Data.OleDb.OleDbConnection
        Dim cmDC As New System.Data.OleDb.OleDbCommand
        Dim dtable As New DataTable
        Dim ssql As String = ""
        cnDc.ConnectionString = objAppSettings.GetConnectionString()
        cnDc.Open()
        cmDC.Connection = cnDc
        Try
            Dim iCnt As Integer = 0
            ' PI_CODE is aliased to PIC_CODE, the same column name GetInsuranceDetails returns, so
            ' both tables expose one name for the insurer code.
            ssql = " SELECT initcap(PIC_DESC) PIC_DESC,PI_CODE PIC_CODE "
            ssql = ssql + "  FROM PORTALINSURANCEMAST  "
            ssql = ssql + " WHERE NVL(PIC_STATUS,'N') = 'Y'  "
            cmDC.CommandText = ssql
            Using adoread = cmDC.ExecuteReader
                dtable.Load(adoread)
            End Using
            cnDc.Close()
            Return dtable
        Catch ex As Exception
            If trnDc IsNot Nothing Then trnDc.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmDC.Dispose()
            cnDc.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active policies, optionally only those for one insurer. An empty or blank picode
    ''' returns every active policy.
    ''' </summary>
    Public Function GetPolicy(Optional ByVal picode As String = "") As DataTable
        Dim trnDc As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim cnDc As New System.Data.OleDb.OleDbConnection
        Dim cmDC As New System.Data.OleDb.OleDbCommand
        Dim dtable As New DataTable
        Dim ssql As String = ""
        cnDc.ConnectionString = objAppSettings.GetConnectionString()
        cnDc.Open()
        cmDC.Connection = cnDc
        Try
            Dim iCnt As Integer = 0
            ' NVL turns null PPC_OP and PPC_IP flags into 'N', so callers always get 'Y' or
            ' another stored value, never null.
            ssql = " SELECT initcap(PPC_DESC) PPC_DESC,PP_CODE PPC_CODE,NVL(PPC_OP,'N') PPC_OP,NVL(PPC_IP,'N') PPC_IP "
            ssql = ssql + "  FROM PORTALPOLICYMAST  "
            ssql = ssql + " WHERE NVL(PPC_STATUS,'N') = 'Y'  "
            If picode.Trim.Length > 0 Then
                ' The insurer code is trimmed and uppercased before comparison, so " ab " matches
                ' PI_CODE 'AB' but not a stored lowercase code.
                ssql = ssql + " AND PI_CODE = '" & Replace(picode.Trim.ToUpper(), "'", "''") & "'  "
            End If
            cmDC.CommandText = ssql
            Using adoread = cmDC.ExecuteReader
                dtable.Load(adoread)
            End Using
            cnDc.Close()
            Return dtable
        Catch ex As Exception
            If trnDc IsNot Nothing Then trnDc.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmDC.Dispose()
            cnDc.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a user's insurer and policy choice, then points the user's PORTALPATIENTS row at that
    ''' record, with both writes in one transaction.
    ''' </summary>
    Public Function UpdateInsurance(PortalInsDto As PortalInsuranceDto) As Boolean
        Dim trnDc As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim cnDC As New System.Data.OleDb.OleDbConnection
        Dim cmDC As New System.Data.OleDb.OleDbCommand
        Dim ssql As String = ""
        Try
            cnDC.ConnectionString = objAppSettings.GetConnectionString()
            cnDC.Open()
            cmDC.Connection = cnDC
            trnDc = cnDC.BeginTransaction
            cmDC.Transaction = trnDc
            ' An empty Slno means no record exists yet, so a new serial is fetched and a row is
            ' inserted. Otherwise the existing row is updated.
            If PortalInsDto.Slno = "" Then
                ' The serial comes from fn_patportins_slno, given the current year and the
                ' session's HoCode. A missing HoCode becomes "" through the & "" concatenation.
                ssql = " select fn_patportins_slno(" & DateTime.Now.Year & ",'" & Replace(HttpContext.Current.Session("HoCode") & "", "'", "''") & "') insSlNO from dual"
                cmDC.CommandText = ssql
                ' The new serial is written back into the DTO and used by the later statements.
                ' The DTO keeps it even if the transaction later rolls back.
                PortalInsDto.Slno = cmDC.ExecuteScalar() & ""
                ssql = "INSERT INTO PORTALINSURANCE (PIC_SLNO,PP_CODE,PI_CODE,PUN_SLNO,US_CODE,PID_EDDATE,MH_CODE) " & _
                        "VALUES " & _
                        " ('" & Replace(PortalInsDto.Slno, "'", "''") & "','" & Replace(PortalInsDto.PPC_CODE, "'", "''") & "','" & Replace(PortalInsDto.PIC_CODE, "'", "''") & "'," & Val(PortalInsDto.punslno) & ",'" & Replace(PortalInsDto.US_CODE, "'", "''") & "',SYSDATE,'" & Replace(HttpContext.Current.Session("HoCode") & "", "'", "''") & "') "
            Else
                ' PIC_SLNO is matched in upper case on both sides, so serials differing only by
                ' case match. Every matched row gets the new codes, edit date and MH_CODE.
                ssql = "Update PORTALINSURANCE  set PP_CODE='" & Replace(PortalInsDto.PPC_CODE.Trim, "'", "''") & "',PI_CODE ='" & Replace(PortalInsDto.PIC_CODE.Trim, "'", "''") & "',PID_EDDATE=SYSDATE,MH_CODE='" & Replace(HttpContext.Current.Session("HoCode") & "", "'", "''") & "' where UPPER(PIC_SLNO)='" & Replace(PortalInsDto.Slno.Trim.ToUpper, "'", "''") & "'"
            End If
            cmDC.CommandText = ssql
            cmDC.ExecuteNonQuery()
            ' Val reads leading digits only: "12ab" gives 12, and "abc" gives 0.
            ssql = "Update PORTALPATIENTS  set PIC_SLNO='" & Replace(PortalInsDto.Slno, "'", "''") & "' where PUN_SLNO=" & Val(PortalInsDto.punslno) & ""
            cmDC.CommandText = ssql
            cmDC.ExecuteNonQuery()
            ' Commit comes after both statements, so a failure in either one rolls back the insert
            ' or update together with the patient link.
            trnDc.Commit()
            cnDC.Close()
            Return True
        Catch ex As Exception
            If trnDc IsNot Nothing Then trnDc.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmDC.Dispose()
            cnDC.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns insurance records joined to their policy and insurer master rows, for one user or
    ''' for all users when punslno is blank.
    ''' </summary>
    Public Function GetInsuranceDetails(Optional ByVal punslno As String = "") As DataTable
        Dim trnDc As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim cnDc As New System.Data.OleDb.OleDbConnection
        Dim cmDC As New System.Data.OleDb.OleDbCommand
        Dim dtable As New DataTable
        Dim ssql As String = ""
        cnDc.ConnectionString = objAppSettings.GetConnectionString()
        cnDc.Open()
        cmDC.Connection = cnDc
        Try
            ssql = "SELECT initcap(PPC_DESC) PPC_DESC, "
            ssql += "  initcap(PIC_DESC) PIC_DESC, "
            ssql += "  PORTALINSURANCE.PUN_SLNO, "
            ssql += "  PORTALINSURANCE.PIC_SLNO, "
            ssql += "  PORTALINSURANCE.PI_CODE PIC_CODE, "
            ssql += "  PORTALINSURANCE.PP_CODE PPC_CODE,PPC_OP,PPC_IP "
            ssql += "FROM PORTALINSURANCE, "
            ssql += "  PORTALPOLICYMAST, "
            ssql += "  PORTALINSURANCEMAST "
            ' These are inner joins, so a PORTALINSURANCE row whose PI_CODE or PP_CODE has no
            ' master row is left out of the result.
            ssql += "WHERE PORTALINSURANCE.PI_CODE=PORTALINSURANCEMAST.PI_CODE "
            ssql += "AND PORTALINSURANCE.PP_CODE  =PORTALPOLICYMAST.PP_CODE "
            If punslno.Trim.Length > 0 Then
                ' Val converts the trimmed text to a number, so a non-numeric punslno such as "x"
                ' filters on PUN_SLNO = 0.
                ssql = ssql + " AND PORTALINSURANCE.PUN_SLNO = " & Val(punslno.Trim) & "  "
            End If
            cmDC.CommandText = ssql
            Using adoread = cmDC.ExecuteReader
                dtable.Load(adoread)
            End Using
            cnDc.Close()
            Return dtable
        Catch ex As Exception
            If trnDc IsNot Nothing Then trnDc.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmDC.Dispose()
            cnDc.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Performs only the patient-link step of UpdateInsurance in its own transaction. It does not
    ''' check that picslno exists in PORTALINSURANCE.
    ''' </summary>
    Public Function UpdatePortalInsurance(pucslno As String, picslno As String) As Boolean
        Dim trnDc As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As New AppSettings
        Dim cnDC As New System.Data.OleDb.OleDbConnection
        Dim cmDC As New System.Data.OleDb.OleDbCommand
        Dim ssql As String = ""
        Try
            cnDC.ConnectionString = objAppSettings.GetConnectionString()
            cnDC.Open()
            cmDC.Connection = cnDC
            trnDc = cnDC.BeginTransaction
            cmDC.Transaction = trnDc
            ' pucslno goes through Val, so non-numeric text updates PUN_SLNO 0. picslno is stored
            ' as given, without trimming.
            ssql = "Update PORTALPATIENTS  set PIC_SLNO='" & Replace(picslno, "'", "''") & "' where PUN_SLNO=" & Val(pucslno) & ""
            cmDC.CommandText = ssql
            cmDC.ExecuteNonQuery()
            trnDc.Commit()
            cnDC.Close()
            Return True
        Catch ex As Exception
            If trnDc IsNot Nothing Then trnDc.Rollback()
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmDC.Dispose()
            cnDC.Dispose()
        End Try
    End Function

End Class
