' Data-access methods on PortalUserDAL link patients to portal accounts, switch a linked patient
' on or off, list portal accounts, staff users and procedures, and save a hospital's portal
' settings. Each method opens its own OleDb connection from AppSettings.GetConnectionString and
' disposes it in Finally. The writing methods run all their statements in one transaction,
' committed at the end and rolled back when an exception is caught. Caught exceptions are logged
' through AppSettings.SaveTextToFile with the current request URL, and reported to the caller as
' False or Nothing. AddPatientToAccount can also repeat its insert in a second database named by
' the "ConnString" setting.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Partial Public Class PortalUserDAL
  ''' <summary>
  ''' Links patient SubPatientNo to account PunCode under the next member number, and repeats the
  ''' insert in the base database when that differs from the main one. The base transaction is
  ''' committed before the main one. Neither is committed until every insert has run, so an error in
  ''' any insert rolls back both and returns False.
  ''' </summary>
  Public Function AddPatientToAccount(ByVal _portalUserDto As PortalUserDto) As Boolean
    Dim objBaseCon As New OleDbConnection
    Dim objBaseTran As OleDbTransaction = Nothing

    Dim objAppSettings As New AppSettings
    Dim objclassDBFunctions As ClassDbFunctions

    Dim objoleCon As New OleDbConnection
    Dim objoleCmd As New OleDbCommand
    Dim objOleTran As OleDbTransaction
    Dim strQuery As String = ""

    objclassDBFunctions = New ClassDbFunctions
    Try
      '''''''''''New DB''''''''''''''''
      objoleCon.ConnectionString = objAppSettings.GetConnectionString()
      objoleCon.Open()
      objoleCmd.Connection = objoleCon
      objOleTran = objoleCon.BeginTransaction()
      objoleCmd.Transaction = objOleTran
      ' Oracle holds this exclusive lock until the transaction commits or rolls back. Two
      ' concurrent calls therefore cannot both read the same maximum and hand out the same member
      ' number.
      objoleCmd.CommandText = " LOCK TABLE PORTALPATIENTS IN EXCLUSIVE MODE "
      objoleCmd.ExecuteNonQuery()
      ' Gaps are not refilled. With members 1, 2 and 5 the next number is 6, and an account with
      ' no rows gets 1 because NVL turns the NULL maximum into 0.
      strQuery = " SELECT (NVL(MAX(TO_NUMBER(PPN_MEMBERSLNO)),0)+1) NEXT_MEMBERSLNO FROM PORTALPATIENTS WHERE PUN_SLNO=? "
      objoleCmd.CommandText = strQuery
      ' The command is reused for every statement, and OleDb binds "?" by position. The old
      ' parameters must be cleared, or they would shift onto the wrong placeholders.
      objoleCmd.Parameters.Clear()
      objoleCmd.Parameters.AddWithValue("?", _portalUserDto.PunCode)
      ' The number is kept as returned and bound to both inserts, so the main and base rows carry
      ' the same PPN_MEMBERSLNO.
      Dim _nextmemberID As Object = objoleCmd.ExecuteScalar

      strQuery = " INSERT INTO PORTALPATIENTS (PUN_SLNO, PT_NO, PPN_ACTIVE, PPN_ADDDATE, PPC_REGMODE, PPC_CREATEDBY,PPN_MEMBERSLNO) "

      ' Active flag 1, SYSDATE, mode 'W' and a NULL creator are fixed. The three "?" take PunCode,
      ' SubPatientNo and the member number in that order.
      strQuery = strQuery & "VALUES (?,?,1,SYSDATE,'W',NULL,?) "
      objoleCmd.CommandText = strQuery
      objoleCmd.Parameters.Clear()
      objoleCmd.Parameters.AddWithValue("?", _portalUserDto.PunCode)
      objoleCmd.Parameters.AddWithValue("?", _portalUserDto.SubPatientNo)
      objoleCmd.Parameters.AddWithValue("?", _nextmemberID)
      objoleCmd.ExecuteNonQuery()

      Dim _basedb As String = ""
      ' _basedb is always empty at this point, so the "ConnString" setting is always read. If it
      ' is missing, ToString on Nothing throws, the main insert is rolled back and False is
      ' returned.
      If _basedb.Trim.Length = 0 Then _basedb = System.Configuration.ConfigurationManager.AppSettings("ConnString").ToString()
      ' The comparison is exact. When both strings match, the main database is the base database,
      ' and the second insert is skipped so the row is not added twice.
      If objAppSettings.GetConnectionString().Equals(_basedb) = False Then

        '''''''''''Base DB'''''''''''''''
        objBaseCon.ConnectionString = _basedb
        objBaseCon.Open()
        ' The same command moves to the base connection. Its Transaction must be switched as well,
        ' because OleDb requires the command's transaction to belong to its connection.
        objoleCmd.Connection = objBaseCon
        objBaseTran = objBaseCon.BeginTransaction()
        objoleCmd.Transaction = objBaseTran
        strQuery = " INSERT INTO PORTALPATIENTS (PUN_SLNO, PT_NO, PPN_ACTIVE, PPN_ADDDATE, PPC_REGMODE, PPC_CREATEDBY,PPN_MEMBERSLNO) "

        strQuery = strQuery & "VALUES (?,?,1,SYSDATE,'W',NULL,?) "
        objoleCmd.CommandText = strQuery
        objoleCmd.Parameters.Clear()
        objoleCmd.Parameters.AddWithValue("?", _portalUserDto.PunCode)
        objoleCmd.Parameters.AddWithValue("?", _portalUserDto.SubPatientNo)
        objoleCmd.Parameters.AddWithValue("?", _nextmemberID)
        objoleCmd.ExecuteNonQuery()
      End If
      ' objBaseTran is set only when the base branch ran, so the base commit happens only when a
      ' second database was written.
      If objBaseTran IsNot Nothing Then
        objBaseTran.Commit()
        objBaseCon.Close()
      End If
      objOleTran.Commit()
      objoleCon.Close()
      Return True
    Catch ex As Exception
      ' A transaction's Connection becomes Nothing after it commits or rolls back. This check
      ' skips a transaction that has already completed.
      If objBaseTran IsNot Nothing AndAlso objBaseTran.Connection IsNot Nothing Then objBaseTran.Rollback()
      If objOleTran IsNot Nothing AndAlso objOleTran.Connection IsNot Nothing Then objOleTran.Rollback()
      objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

      Return False
    Finally
      objoleCmd.Dispose()
      objoleCon.Dispose()
      objBaseCon.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Sets PPN_ACTIVE to 1 when Active is True and to 0 otherwise, for member MemberID of account
  ''' PunCode, in the main database only. It returns True even when no row matches.
  ''' </summary>
  Public Function InactiveActivePatientFromAccount(ByVal _portalUserDto As PortalUserDto) As Boolean

    Dim objAppSettings As New AppSettings
    Dim objclassDBFunctions As ClassDbFunctions

    Dim objoleCon As New OleDbConnection
    Dim objoleCmd As New OleDbCommand
    Dim objOleTran As OleDbTransaction
    Dim strQuery As String = ""

    objclassDBFunctions = New ClassDbFunctions
    Try
      '''''''''''New DB''''''''''''''''
      objoleCon.ConnectionString = objAppSettings.GetConnectionString()
      objoleCon.Open()
      objoleCmd.Connection = objoleCon
      objOleTran = objoleCon.BeginTransaction()
      objoleCmd.Transaction = objOleTran

      Dim _status As Integer
      If _portalUserDto.Active Then _status = 1 Else _status = 0
      ' _status comes from a Boolean, so the text placed in the SQL is only ever 0 or 1.
      strQuery = " UPDATE  PORTALPATIENTS SET PPN_ACTIVE=" & _status & " "

      strQuery = strQuery & " WHERE PUN_SLNO=? AND PPN_MEMBERSLNO=? "
      objoleCmd.CommandText = strQuery
      ' Bound in placeholder order: account first, then member number.
      objoleCmd.Parameters.AddWithValue("?", _portalUserDto.PunCode)
      objoleCmd.Parameters.AddWithValue("?", _portalUserDto.MemberID)
      objoleCmd.ExecuteNonQuery()
      objOleTran.Commit()
      objoleCon.Close()

      Return True
    Catch ex As Exception
      ' objOleTran is still Nothing when the failure happens before BeginTransaction, for example
      ' while opening the connection.
      If objOleTran IsNot Nothing Then objOleTran.Rollback()
      objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

      Return False
    Finally
      objoleCmd.Dispose()
      objoleCon.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' With us_code, returns that account whatever its active flag. With no code, returns every
  ''' account where PUN_ACTIVE=1. Rows are ordered by PUC_NAME, and Nothing is returned on error.
  ''' </summary>
  Public Function GetPortalUsers(Optional ByVal us_code As String = "") As DataTable
    Dim objAppSettings As New AppSettings
    Dim objoleCon As New OleDbConnection
    Dim objoleCmd As New OleDbCommand
    Dim dt_Name As New DataTable
    Dim strQuery As String = ""
    Try
      objoleCon.ConnectionString = objAppSettings.GetConnectionString()
      objoleCon.Open()
      objoleCmd.Connection = objoleCon
      strQuery = " select PUC_NAME,PUN_SLNO,PUC_DISPLAYNAME,PUC_MOBILE,PUC_EMAIL,PUC_PTNO,PUC_DOCODE,PUC_FAMILYNAME,PUN_BALANCE from portaluser where "
      ' The code is trimmed both for the test and for the bound value, so "  " counts as no code.
      If us_code.Trim.Length > 0 Then
        strQuery = strQuery & "  PUN_SLNO=? "
        objoleCmd.Parameters.AddWithValue("?", us_code.Trim)
      Else
        strQuery = strQuery & "  PUN_ACTIVE=1 "
      End If
      strQuery = strQuery & " order by PUC_NAME "
      objoleCmd.CommandText = strQuery
      ' Load copies every row and column from the reader into the table before the connection is
      ' closed.
      Using objOleRead As OleDb.OleDbDataReader = objoleCmd.ExecuteReader
        dt_Name.Load(objOleRead)
      End Using
      '--Close Connection
      objoleCon.Close()
      Return dt_Name
    Catch ex As Exception
      objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      objoleCmd.Dispose()
      objoleCon.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Returns at most 50 active procedures (PDC_STATUS 'Y') of hospital MH_CODE whose description
  ''' contains _Search, ignoring case. An empty search becomes LIKE '%%' and matches every
  ''' description.
  ''' </summary>
  Public Function GetProcedures(ByVal MH_CODE As String, Optional ByVal _Search As String = "") As DataTable

    Dim objAppSettings As New AppSettings
    Dim objoleCon As New OleDbConnection
    Dim objoleCmd As New OleDbCommand
    Dim dt_pro As New DataTable
    Dim strQuery As String = ""
    Try
      objoleCon.ConnectionString = objAppSettings.GetConnectionString()
      objoleCon.Open()
      objoleCmd.Connection = objoleCon
      strQuery = "           select pd_code, PDC_DESC, PDC_ALIAS , PDN_RATE from ( SELECT VW_PRODESCRIPTION.pd_code,"
      strQuery = strQuery & "         VW_PRODESCRIPTION.PDC_DESC,"
      strQuery = strQuery & "         VW_PRODESCRIPTION.PDC_ALIAS,"
      ' row_number numbers the rows 1, 2, 3 and so on in description order, so the outer filter
      ' RNumber <= 50 keeps the first 50 alphabetically.
      strQuery = strQuery & "         VW_PRODESCRIPTION.PDN_RATE, row_number() over (order by  VW_PRODESCRIPTION.PDC_DESC) RNumber "
      strQuery = strQuery & "            FROM VW_PRODESCRIPTION"
      strQuery = strQuery & "   WHERE    VW_PRODESCRIPTION.PDC_STATUS = 'Y'"
      strQuery = strQuery & "         AND VW_PRODESCRIPTION.MH_CODE = '" & MH_CODE.Trim.Replace("'", "''") & "'"
      ' Both the search text and PDC_DESC are upper-cased, so " ab " searches for '%AB%' and
      ' matches "Cabin" as well as "ABC".
      strQuery = strQuery & "   AND Upper(PDC_DESC) LIKE '%" & _Search.Trim.ToUpper.Replace("'", "''") & "%'"
      strQuery = strQuery & "       ORDER BY VW_PRODESCRIPTION.PDC_DESC ASC) where  RNumber <= 50"
      objoleCmd.CommandText = strQuery
      Using objOleRead As OleDb.OleDbDataReader = objoleCmd.ExecuteReader
        dt_pro.Load(objOleRead)
      End Using
      '--Close Connection
      objoleCon.Close()
      Return dt_pro
    Catch ex As Exception
      objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      objoleCmd.Dispose()
      objoleCon.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' In one transaction it saves the PORTALSETTINGS row for MultiHospitalCode, then updates that
  ''' hospital's MULTIHOSPITAL row, then rebuilds PORTALPHYFILECATEGORY. Any failure rolls back all
  ''' three steps and returns False.
  ''' </summary>
  Public Function SaveGeneralSettings(ByVal SetingDTO As PortalGenSettingsDTO) As Boolean

    Dim objAppSettings As New AppSettings
    Dim objclassDBFunctions As ClassDbFunctions
    Dim objoleCon As New OleDbConnection
    Dim objoleCmd As New OleDbCommand
    Dim objOleTran As OleDbTransaction

    Dim strQuery As String = ""
    Dim intNextNumber As Long = 0
    objclassDBFunctions = New ClassDbFunctions
    Dim strString As String = ""
    Try
      '''''''''''New DB''''''''''''''''
      objoleCon.ConnectionString = objAppSettings.GetConnectionString()
      objoleCon.Open()
      objoleCmd.Connection = objoleCon
      objOleTran = objoleCon.BeginTransaction()
      objoleCmd.Transaction = objOleTran
      With SetingDTO
        'Multi Hospital
        If .DefaultHospital = "Y" Then
          strQuery = " UPDATE PORTALSETTINGS SET PSC_DEFAULTHOSPITAL='N'"
          objoleCmd.CommandText = strQuery
          objoleCmd.ExecuteNonQuery()
        End If
        ' Any Mode other than "U" inserts a new row.
        If .Mode = "U" Then
          ' Text values are quoted with their single quotes doubled. Numeric members such as
          ' GracePeriod, OtpTimeOut, NoAppSlots and NextGraceHrs are placed in the SQL bare.
          strQuery = " UPDATE PORTALSETTINGS SET PSC_DEFPORTALUSCODE='" & Replace(.UserCode.Trim, "'", "''") & "',PSN_APPGRACEDAY=" & .GracePeriod & ",PSC_PAYGATEWAY='" & Replace(.GateWay, "'", "''") & "',PD_CODE='" & Replace(.AppoinmentProcedure.Trim, "'", "''") & "',PSC_PAYMENT='" & Replace(.Payment, "'", "''") & "',PSC_OTPGENERATIONREQ='" & Replace(.AllowOTPGeneration, "'", "''") & "',PSC_INSURANCE='" & Replace(.AllowInsValidation, "'", "''") & "',psn_otptimeout=" & .OtpTimeOut & ",PSC_ENABLEDRAVAILABILITY='" & Replace(.EnableDrAvailability, "'", "''") & "',PSC_MULTIDBCLINIC='" & Replace(.Enablemultidbclinic, "'", "''") & "',psc_hidebillno ='" & Replace(.HideBillNo, "'", "''") & "',psn_appslotnumberdisplay=" & .NoAppSlots & ",psn_nextavailgracehr=" & .NextGraceHrs & ","
          strQuery = strQuery & " PSN_APPAMOUNT =" & .FeeAmt & ",PSC_ALLOWREGISTRATION='" & Replace(.NewUser, "'", "''") & "',PSC_ENABLELABRESULT='" & Replace(.LabResult, "'", "''") & "',PSC_ENABLEBBDONAR='" & Replace(.DonorRegistration, "'", "''") & "',PSC_ENABLETREATMENTVIEW='" & Replace(.TreatmentView, "'", "''") & "',PSC_DEFPORTALOUCODE='" & Replace(.OuCode, "'", "''") & "',PSC_DEFPORTALDOCODE='" & Replace(.DoCode, "'", "''") & "',PSC_ENABLEPACKAGEBOOKING='" & Replace(.PackageRequired, "'", "''") & "',PSC_DEFPORTLBCODE='" & Replace(.LabBillingOutletCode, "'", "''") & "',PSC_ENABLERADRESULT='" & Replace(.EnableRadResult, "'", "''") & "' ,PSC_ENABLEPFILEATTACHMENTS='" & Replace(.EnableFileAttachments, "'", "''") & "',PSC_ENABLETABULARVIEW='" & Replace(.EnableTabularView, "'", "''") & "',PSC_ENABLEMOBILEVALIDATION='" & Replace(.EnableMobileNoValidation, "'", "''") & "',PSN_VALIDMOBILEDIGITS=" & .NoofValidDigits & ",PSC_DEFCOUNTRYCODE='" & Replace(.DefCountryCode, "'", "''") & "',PSC_RESULTAFTERDRVIEW='" & Replace(.ResultViewAfterDrView, "'", "''") & "',PSC_ADVCODE='" & Replace(.AdvBookingProcedure, "'", "''") & "',PSC_CONCODE='" & Replace(.ConsultationProcedure, "'", "''") & "',PSN_ADVFEE=" & .AdvBookingAmt & ",PSN_CONFEE=" & .ConsultationAmt & ",PSC_PAYGATEWAYNAME='" & Replace(.PaymentGatewayName, "'", "''") & "',PG_SLNO='" & Replace(.PaymentGatewayCode, "'", "''") & "',PSC_OPCNTRCODE='" & Replace(.OPCounterCode, "'", "''") & "',PSC_DISTRIBUTED='" & Replace(.AllowDistributedDB, "'", "''") & "',PSC_REGCODE='" & Replace(.RegistrationProcedure, "'", "''") & "',PSN_REGFEE=" & .RegistrationAmt & ",PSC_DEFAULTHOSPITAL='" & Replace(.DefaultHospital, "'", "''") & "' "
          ' The update is limited to this hospital's row. If that row does not exist, nothing
          ' changes and the method still returns True.
          strQuery = strQuery & " WHERE MH_CODE='" & Replace(.MultiHospitalCode.Trim, "'", "''") & "' "
        Else
          ' Each column here pairs with the value in the same position of the VALUES list below,
          ' so any added column must go into both lists at the same place.
          strQuery = " INSERT INTO  PORTALSETTINGS(PSC_DEFPORTALUSCODE,PSN_APPGRACEDAY,PSC_PAYGATEWAY,PD_CODE,PSC_PAYMENT,PSN_APPAMOUNT, MH_CODE,PSC_ALLOWREGISTRATION,PSC_ENABLELABRESULT,PSC_ENABLEBBDONAR,PSC_ENABLETREATMENTVIEW,PSC_DEFPORTALOUCODE,PSC_DEFPORTALDOCODE,PSC_ENABLEPACKAGEBOOKING,PSC_DEFPORTLBCODE,PSC_ENABLERADRESULT,PSC_ENABLEPFILEATTACHMENTS,PSC_ENABLETABULARVIEW,PSC_ENABLEMOBILEVALIDATION,PSN_VALIDMOBILEDIGITS,PSC_DEFCOUNTRYCODE,PSC_RESULTAFTERDRVIEW,PSC_ADVCODE,PSC_CONCODE,PSN_ADVFEE,PSN_CONFEE,PSC_PAYGATEWAYNAME,PG_SLNO,PSC_OPCNTRCODE,PSC_DISTRIBUTED,PSC_REGCODE,PSN_REGFEE,PSC_OTPGENERATIONREQ,PSC_INSURANCE,PSC_DEFAULTHOSPITAL,psn_otptimeout,PSC_ENABLEDRAVAILABILITY,PSC_MULTIDBCLINIC,psc_hidebillno,psn_appslotnumberdisplay,psn_nextavailgracehr)"
          strQuery = strQuery & " VALUES('" & Replace(.UserCode.Trim, "'", "''") & "'," & .GracePeriod & ",'" & Replace(.GateWay, "'", "''") & "','" & Replace(.AppoinmentProcedure, "'", "''") & "','" & Replace(.Payment, "'", "''") & "'," & .FeeAmt & ",'" & Replace(.MultiHospitalCode, "'", "''") & "','" & Replace(.NewUser, "'", "''") & "','" & Replace(.LabResult, "'", "''") & "','" & Replace(.DonorRegistration, "'", "''") & "','" & Replace(.TreatmentView, "'", "''") & "','" & Replace(.OuCode, "'", "''") & "','" & Replace(.DoCode, "'", "''") & "','" & Replace(.PackageRequired, "'", "''") & "','" & Replace(.LabBillingOutletCode, "'", "''") & "','" & Replace(.EnableRadResult, "'", "''") & "','" & Replace(.EnableFileAttachments, "'", "''") & "','" & Replace(.EnableTabularView, "'", "''") & "','" & Replace(.EnableMobileNoValidation, "'", "''") & "'," & .NoofValidDigits & ",'" & Replace(.DefCountryCode, "'", "''") & "','" & Replace(.ResultViewAfterDrView, "'", "''") & "','" & Replace(.AdvBookingProcedure, "'", "''") & "','" & Replace(.ConsultationProcedure, "'", "''") & "'," & .AdvBookingAmt & "," & .ConsultationAmt & ",'" & Replace(.PaymentGatewayName, "'", "''") & "','" & Replace(.PaymentGatewayCode, "'", "''") & "','" & Replace(.OPCounterCode, "'", "''") & "','" & Replace(.AllowDistributedDB, "'", "''") & "','" & Replace(.RegistrationProcedure, "'", "''") & "'," & .RegistrationAmt & ",'" & Replace(.AllowOTPGeneration, "'", "''") & "','" & Replace(.AllowInsValidation, "'", "''") & "','" & Replace(.DefaultHospital, "'", "''") & "'," & .OtpTimeOut & ",'" & Replace(.EnableDrAvailability, "'", "''") & "','" & Replace(.Enablemultidbclinic, "'", "''") & "','" & Replace(.HideBillNo, "'", "''") & "'," & .NoAppSlots & "," & .NextGraceHrs & ") "
        End If
      End With
      objoleCmd.CommandText = strQuery
      objoleCmd.ExecuteNonQuery()

      ' AdvbookDays and Location are stored on the MULTIHOSPITAL row, not in PORTALSETTINGS, and
      ' this runs after both the update and the insert paths.
      strQuery = "UPDATE MULTIHOSPITAL SET MHN_MAXFUTUREAPPOINTDAYS=" & SetingDTO.AdvbookDays & ",MHC_LOCATIONS='" & Replace(SetingDTO.Location, "'", "''") & "' WHERE MH_CODE='" & Replace(SetingDTO.MultiHospitalCode, "'", "''") & "'"
      objoleCmd.CommandText = strQuery
      objoleCmd.ExecuteNonQuery()

      If SetingDTO.EnableFileAttachments = "Y" Then
        ' The DELETE has no WHERE, so every category row is removed, whatever its hospital, before
        ' ListOfAttachments is written back.
        strQuery = "DELETE FROM PORTALPHYFILECATEGORY "
        objoleCmd.CommandText = strQuery
        objoleCmd.ExecuteNonQuery()
        ' An empty list leaves the table empty. FileNumber goes into the SQL bare, and UserCode is
        ' trimmed and quoted.
        For Each objAttachments As PortalAttachmentsDTO In SetingDTO.ListOfAttachments
          strQuery = "INSERT INTO PORTALPHYFILECATEGORY(PHY_SLNO,US_CODE,CR_DATE) "
          strQuery = strQuery & " VALUES ( " & objAttachments.FileNumber & ",'" & Replace(objAttachments.UserCode.Trim, "'", "''") & "',SYSDATE) "
          objoleCmd.CommandText = strQuery
          objoleCmd.ExecuteNonQuery()
        Next
      Else
        ' Turning attachments off clears the whole table.
        strQuery = "DELETE FROM PORTALPHYFILECATEGORY "
        objoleCmd.CommandText = strQuery
        objoleCmd.ExecuteNonQuery()
      End If

      objOleTran.Commit()
      objoleCon.Close()
      Return True
    Catch ex As Exception
      If objOleTran IsNot Nothing Then objOleTran.Rollback()
      objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return False
    Finally
      objoleCmd.Dispose()
      objoleCon.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' With us_code, returns that user. Otherwise any ALL other than "A" returns only users with
  ''' USC_STATUS 'Y', and the default "A" returns all users. Names pass through initcap and rows are
  ''' ordered by name.
  ''' </summary>
  Public Function GetUsers(Optional ByVal us_code As String = "", Optional ByVal ALL As Char = "A"c) As DataTable
    Dim objAppSettings As New AppSettings
    Dim objoleCon As New OleDbConnection
    Dim objoleCmd As New OleDbCommand
    Dim dt_Name As New DataTable
    Dim strQuery As String = ""
    Try
      objoleCon.ConnectionString = objAppSettings.GetConnectionString()
      objoleCon.Open()
      objoleCmd.Connection = objoleCon
      strQuery = "select  initcap(USERS.USC_NAME) USC_NAME,USERS.US_CODE,USERS.USC_STATUS from USERS where"
      If us_code.Trim.Length > 0 Then
        strQuery = strQuery & "  US_CODE='" & us_code.Replace("'", "''") & "' "
      ElseIf ALL <> "A" Then
        strQuery = strQuery & "  USC_STATUS ='Y' "
      Else
        ' "1=1" keeps the WHERE already in the query valid when no filter applies.
        strQuery = strQuery & "  1=1 "
      End If
      strQuery = strQuery & " order by USC_NAME"
      objoleCmd.CommandText = strQuery
      Using objOleRead As OleDb.OleDbDataReader = objoleCmd.ExecuteReader
        dt_Name.Load(objOleRead)
      End Using
      '--Close Connection
      objoleCon.Close()
      Return dt_Name
    Catch ex As Exception
      objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      objoleCmd.Dispose()
      objoleCon.Dispose()
    End Try
  End Function
End Class
