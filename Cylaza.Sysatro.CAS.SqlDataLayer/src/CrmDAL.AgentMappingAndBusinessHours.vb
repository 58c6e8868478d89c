' Saves and deletes agent-to-subgroup mappings, saves business-hours headers with their detail
' rows, and reads bill, test-result, scan-result and business-hours data from an Oracle database
' through OleDb. Each write method opens its own connection and transaction and runs every
' statement through one command. It then either commits and returns True, or rolls back, logs the
' exception and returns False. The read methods reuse the class-level connection and command
' fields, bind positional ? parameters in the order they appear in the SQL, and load the reader
' into a DataTable. Every method writes caught exceptions to the log through
' AppSettings.SaveTextToFile, including the current request URL.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports System.Globalization

Partial Public Class CrmDAL

  ''' <summary>
  ''' Replaces the whole agent list for one SG_CODE in one transaction: deletes every existing
  ''' mapping for it, then inserts one row per listed agent. Returns True on commit and False after
  ''' a rollback.
  ''' </summary>
  Public Function SaveCRMAgentMapping(ByVal _crmAgentMapping As CRMAgentsMappingDto) As Boolean
    Dim _appSetting As New AppSettings
    Dim sqlCmd As OleDbCommand
    Dim sqlTrns As OleDbTransaction
    Dim sqlCon As New OleDbConnection
    sqlCmd = New OleDbCommand
    Dim RetVal As Integer
    Dim retsave As Boolean
    Dim sbSql As String = ""

    ' The connection is opened and the transaction begun before the Try, so a failure to connect
    ' reaches the caller as an exception instead of a False result.
    sqlCon.ConnectionString = _appSetting.GetConnectionString()
    sqlCon.Open()
    sqlCmd.Connection = sqlCon
    sqlTrns = sqlCon.BeginTransaction
    sqlCmd.Transaction = sqlTrns
    RetVal = 0
    Try
      ' An empty agent list skips every statement, so existing mappings are kept and the empty
      ' transaction commits with True. A Nothing list throws here, rolls back and returns False.
      If _crmAgentMapping.CRMAgents.Count > 0 Then
        ' Deleting first makes the save a full replacement: an agent missing from the new list
        ' loses its mapping.
        sbSql = "DELETE FROM CRMAGENTMAPPING WHERE SG_CODE=?"
        sqlCmd.CommandText = sbSql
        sqlCmd.Parameters.Clear()
        ' If(CObj(x), DBNull.Value) sends DBNull for a Nothing value, while an empty string is
        ' passed through as it is.
        sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_crmAgentMapping.SGCode), DBNull.Value)
        sqlCmd.ExecuteNonQuery()

        For Each _crmAgentDto As CRMAgents In _crmAgentMapping.CRMAgents
          ' For each listed agent, subgroup rows of this SG_CODE that name that agent as
          ' reassigned agent get the field blanked before the mapping row is inserted again.
          sbSql = "UPDATE FBSUBGROUP SET SGN_REASSIGNEDAGENT='' WHERE SG_CODE=? AND SGN_REASSIGNEDAGENT=?"
          sqlCmd.CommandText = sbSql
          sqlCmd.Parameters.Clear()
          ' Parameters are positional, so they must be added in the order of the ? marks: SG_CODE
          ' first, then the agent code.
          sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_crmAgentMapping.SGCode), DBNull.Value)
          sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_crmAgentDto.crmAgents), DBNull.Value)
          sqlCmd.ExecuteNonQuery()

          sbSql = "INSERT INTO CRMAGENTMAPPING(SG_CODE , "
          sbSql &= "    US_CODE  ) "
          sbSql &= "  VALUES ( "
          sbSql &= " ?, "
          sbSql &= " ?) "
          sqlCmd.CommandText = sbSql
          sqlCmd.Parameters.Clear()
          ' An agent that appears twice in the list is inserted twice. If that raises an error,
          ' the rollback also undoes the earlier delete.
          sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_crmAgentMapping.SGCode), DBNull.Value)
          sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_crmAgentDto.crmAgents), DBNull.Value)
          sqlCmd.ExecuteNonQuery()
        Next
      End If
      ' The commit runs only after every statement has succeeded, so a failure at any agent leaves
      ' the previous mappings in place.
      sqlTrns.Commit()
      sqlCon.Close()
      retsave = True
    Catch ex As Exception
      ' The rollback undoes the delete and any rows already inserted for earlier agents.
      sqlTrns.Rollback()
      _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      retsave = False
    Finally
      sqlCmd.Dispose()
      sqlCon.Dispose()
    End Try
    Return retsave
  End Function

  ''' <summary>
  ''' Removes only the listed agents from one SG_CODE, leaving other mappings in place, and blanks
  ''' the reassigned-agent field for those agents on that subgroup. An empty list changes nothing
  ''' and returns True.
  ''' </summary>
  Public Function DelCRMAgentMapping(ByVal _crmAgentMapping As CRMAgentsMappingDto) As Boolean
    Dim _appSetting As New AppSettings
    Dim sqlCmd As OleDbCommand
    Dim sqlTrns As OleDbTransaction
    Dim sqlCon As New OleDbConnection
    sqlCmd = New OleDbCommand
    Dim retdel As Boolean
    Dim RetVal As Integer
    Dim sbSql As String = ""

    sqlCon.ConnectionString = _appSetting.GetConnectionString()
    sqlCon.Open()
    sqlCmd.Connection = sqlCon
    sqlTrns = sqlCon.BeginTransaction
    sqlCmd.Transaction = sqlTrns
    RetVal = 0
    Try
      If _crmAgentMapping.CRMAgents.Count > 0 Then
        For Each _crmAgentDto As CRMAgents In _crmAgentMapping.CRMAgents
          ' Rows are deleted by the SG_CODE and US_CODE pair, so an agent not mapped to this
          ' subgroup matches no row and raises no error.
          sbSql = "DELETE FROM CRMAGENTMAPPING WHERE SG_CODE=? AND US_CODE=?"
          sqlCmd.CommandText = sbSql
          sqlCmd.Parameters.Clear()
          sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_crmAgentMapping.SGCode), DBNull.Value)
          sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_crmAgentDto.crmAgents), DBNull.Value)
          sqlCmd.ExecuteNonQuery()

          sbSql = "UPDATE FBSUBGROUP SET SGN_REASSIGNEDAGENT='' WHERE SG_CODE=? AND SGN_REASSIGNEDAGENT=?"
          sqlCmd.CommandText = sbSql
          sqlCmd.Parameters.Clear()
          sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_crmAgentMapping.SGCode), DBNull.Value)
          sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_crmAgentDto.crmAgents), DBNull.Value)
          sqlCmd.ExecuteNonQuery()
        Next
      End If
      ' All deletes and updates commit together, and any failure rolls back the whole list.
      sqlTrns.Commit()
      sqlCon.Close()
      retdel = True
    Catch ex As Exception
      sqlTrns.Rollback()
      _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      retdel = False
    Finally
      sqlCmd.Dispose()
      sqlCon.Dispose()
    End Try
    Return retdel
  End Function

  ''' <summary>
  ''' Returns one row per bill of the patient that has at least one item in the product category
  ''' type given by ReportType, newest bill date first. Returns Nothing when an exception is caught
  ''' and logged.
  ''' </summary>
  Public Function GetBillDetails(ByVal pat_no As String, ByVal ReportType As String) As DataTable
    Dim _rtVal As DataTable
    Dim _strSql As String = ""
    Dim dtLdl As New DataTable

    Try
      _sqlCon.ConnectionString = _appSetting.GetConnectionString()
      _sqlCon.Open()
      _OleDbCommand.Connection = _sqlCon
      ' The outer DISTINCT over bill number, date and serial collapses the per-item rows of the
      ' inner join, so a bill with three matching items appears once.
      _strSql &= "SELECT DISTINCT BM_NO, "
      _strSql &= "  BMD_DATE, BMC_SLNO "
      _strSql &= "FROM "
      _strSql &= "  (SELECT billmast.BM_NO, "
      _strSql &= "    billmast.BMD_DATE, "
      _strSql &= "    billmast.BMC_SLNO, "
      _strSql &= "    billdetl.PD_CODE, "
      _strSql &= "    prodescription.PD_CODE, "
      _strSql &= "    prodescription.PDC_DESC, "
      _strSql &= "    prodescription.PG_CODE, "
      _strSql &= "    progroup.PGC_DESC, "
      _strSql &= "    progroup.PC_CODE, "
      _strSql &= "    procategory.pc_code, "
      _strSql &= "    procategory.PCC_DESC "
      _strSql &= "  FROM billmast, "
      _strSql &= "    billdetl, "
      _strSql &= "    prodescription, "
      _strSql &= "    procategory, "
      _strSql &= "    progroup "
      _strSql &= "  WHERE billmast.BMC_SLNO   =billdetl.BMC_SLNO "
      _strSql &= "  AND billdetl.PD_CODE      =prodescription.PD_CODE "
      _strSql &= "  AND PRODESCRIPTION.PG_CODE=progroup.PG_CODE "
      _strSql &= "  AND progroup.PC_CODE      =procategory.PC_CODE "
      ' Parameter order follows the ? marks: ReportType binds PCC_TYPE here and pat_no binds PT_NO
      ' on the next line.
      _strSql &= "  AND procategory.PCC_TYPE  =? "
      _strSql &= "  AND billmast.PT_NO        =? "
      _strSql &= "  ) "
      _strSql &= "ORDER BY BMD_DATE DESC"
      _OleDbCommand.CommandText = _strSql
      _OleDbCommand.Parameters.Clear()
      _OleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(ReportType), DBNull.Value)
      _OleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(pat_no), DBNull.Value)
      Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
        dtLdl.Load(dr)
      End Using
      _rtVal = dtLdl
    Catch ex As Exception
      _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
    Finally
      ' Finally closes the class-level connection whether or not the query failed, leaving it
      ' closed for the next method that opens it.
      _sqlCon.Close()
    End Try
    Return _rtVal
  End Function

  ''' <summary>
  ''' Lists each item of one bill that belongs to category type 'L' and has a matching test result
  ''' row. The inner join leaves out items that have no result row.
  ''' </summary>
  Public Function FillTestDetails(ByVal BillNo As String) As DataTable
    Dim _rtVal As DataTable
    Dim _strSql As String = ""
    Dim dtldl As New DataTable
    Try
      _sqlCon.ConnectionString = _appSetting.GetConnectionString()
      _sqlCon.Open()
      _OleDbCommand.Connection = _sqlCon
      _strSql &= "SELECT billmast.BM_NO, "
      _strSql &= "  billmast.BMD_DATE, "
      _strSql &= "  billmast.BMC_SLNO, "
      _strSql &= "  billdetl.PD_CODE, "
      _strSql &= "  prodescription.PD_CODE, "
      _strSql &= "  prodescription.PDC_DESC, "
      _strSql &= "  prodescription.PG_CODE, "
      _strSql &= "  progroup.PGC_DESC, "
      _strSql &= "  progroup.PC_CODE, "
      _strSql &= "  procategory.pc_code, "
      _strSql &= "  procategory.PCC_DESC, "
      _strSql &= "  billdetl.BMC_CNT, "
      ' NVL reports 'N' when the checked or printed flag is null, so these two columns never come
      ' back as DBNull.
      _strSql &= "  NVL(TESTRESULT.TSC_CHECKED,'N') TSC_CHECKED, "
      _strSql &= "  NVL(TESTRESULT.TSC_PRINTED,'N') TSC_PRINTED, "
      _strSql &= "TESTRESULT.TSC_PDCODESUB, "
      _strSql &= " TESTRESULT.PDC_TESTREPTYPE PDC_REPTYPE"
      _strSql &= "   FROM billmast, "
      _strSql &= "  billdetl, "
      _strSql &= "  prodescription, "
      _strSql &= "  procategory, "
      _strSql &= "  progroup, "
      _strSql &= "  testresult "
      _strSql &= " WHERE billmast.BMC_SLNO   =billdetl.BMC_SLNO "
      _strSql &= " AND billdetl.PD_CODE      =prodescription.PD_CODE "
      _strSql &= " AND PRODESCRIPTION.PG_CODE=progroup.PG_CODE "
      _strSql &= " AND progroup.PC_CODE      =procategory.PC_CODE "
      ' A result row is matched on bill serial, product code and BMC_CNT, so a product billed
      ' twice on one bill pairs each line with its own result.
      _strSql &= " AND testresult.BMC_SLNO   =billmast.BMC_SLNO "
      _strSql &= " AND testresult.PD_CODE    =billdetl.PD_CODE "
      _strSql &= " AND billdetl.BMC_CNT = testresult.BMC_CNT "
      _strSql &= " AND procategory.PCC_TYPE  ='L' "
      _strSql &= " AND billmast.BMC_SLNO     =?"
      _OleDbCommand.CommandText = _strSql
      _OleDbCommand.Parameters.Clear()
      _OleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(BillNo), DBNull.Value)
      Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
        dtldl.Load(dr)
      End Using
      _rtVal = dtldl
    Catch ex As Exception
      _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
    Finally
      _sqlCon.Close()
    End Try
    Return _rtVal
  End Function

  ''' <summary>
  ''' Inserts a new business-hours header when BH_SLNO is 0 and otherwise updates the existing
  ''' header; for type "SLD" it also writes the detail rows. All of this runs in one transaction,
  ''' returning True on commit and False after a rollback.
  ''' </summary>
  Public Function SaveBusinesHours(ByVal _CrmBusHrs As CrmBusinessHoursDto) As Boolean
    Dim _appSetting As New AppSettings
    Dim sqlCmd As OleDbCommand
    Dim sqlTrns As OleDbTransaction
    Dim sqlCon As New OleDbConnection
    sqlCmd = New OleDbCommand
    Dim RetVal As Integer
    Dim retsave As Boolean
    Dim sbSql As String = ""
    RetVal = 0
    sqlCon.ConnectionString = _appSetting.GetConnectionString()
    sqlCon.Open()
    sqlCmd.Connection = sqlCon
    sqlTrns = sqlCon.BeginTransaction
    sqlCmd.Transaction = sqlTrns
    Try
      If _CrmBusHrs.BH_SLNO = 0 Then
        ' The exclusive lock is held until commit or rollback, so no other save can read the same
        ' MAX(BH_SLNO) and insert a duplicate number.
        sbSql = "LOCK TABLE CRMBUSINESSHOURS IN EXCLUSIVE MODE"
        sqlCmd.CommandText = sbSql
        sqlCmd.ExecuteNonQuery()
        ' NVL turns the NULL maximum of an empty table into 0, so the first header gets 1; with a
        ' current maximum of 41 the new header gets 42.
        sbSql = "select NVL(MAX(BH_SLNO),0) from CRMBUSINESSHOURS"
        sqlCmd.CommandText = sbSql
        ' ExecuteScalar returns Object, which is added to 1 and converted to Integer for RetVal.
        RetVal = sqlCmd.ExecuteScalar + 1
        sbSql = "INSERT "
        sbSql &= "INTO CRMBUSINESSHOURS "
        sbSql &= "  ( "
        sbSql &= "    BH_SLNO, "
        sbSql &= "    BHC_NAME, "
        sbSql &= "    BHC_DESC, "
        sbSql &= "    BHC_TYPE, "
        sbSql &= "    BHC_ACTIVE,US_CODE,BHD_EDDATE "
        sbSql &= "  ) "
        sbSql &= "  VALUES "
        sbSql &= "  ( "
        ' The new serial is written into the SQL text as a number literal, while the other five
        ' values are bound as positional parameters in column order.
        sbSql &= " " & RetVal & ", ?, "
        sbSql &= " ?, ?, ?,"
        sbSql &= "   ?, sysdate "
        sbSql &= "  )"
        sqlCmd.CommandText = sbSql
        sqlCmd.Parameters.Clear()

        ' BHC_NAME is trimmed without a null check, so a Nothing name throws here and the save
        ' rolls back and returns False.
        sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = _CrmBusHrs.BHC_NAME.Trim
        Dim param1 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
        param1.Value = If(CObj(_CrmBusHrs.BHC_DESC), DBNull.Value)
        sqlCmd.Parameters.Add(param1)
        sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_CrmBusHrs.BHC_TYPE), DBNull.Value)
        sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_CrmBusHrs.BHC_ACTIVE), DBNull.Value)
        sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_CrmBusHrs.UserCode), DBNull.Value)

        Dim rowsSaved As Integer
        rowsSaved = sqlCmd.ExecuteNonQuery()
        ' Detail rows are written only when the header insert reported a row and the type is
        ' exactly "SLD"; for any other type the ListDetailDTO entries are ignored.
        If rowsSaved > 0 Then
          If _CrmBusHrs.BHC_TYPE = "SLD" Then
            For Each _CrmBusHrsDetlDto As CrmBusinessHoursDetailDto In _CrmBusHrs.ListDetailDTO
              With _CrmBusHrsDetlDto
                sbSql = "INSERT "
                sbSql &= "INTO CRMBUSINESSHRSDETL "
                sbSql &= "  ( "
                sbSql &= "    BH_SLNO, "
                sbSql &= "    BDN_DURATIONMINS, "
                sbSql &= "    BDN_DURATIONHRS, "
                sbSql &= "    BDD_STARTINGHOUR, "
                sbSql &= "    BDD_ENDINGHOUR, "
                sbSql &= "    BDC_DAY "
                sbSql &= "  ) "
                sbSql &= "  VALUES "
                sbSql &= "  ( "
                ' Duration minutes and hours are concatenated into the SQL as numeric literals,
                ' and only BDC_DAY is bound as a parameter.
                sbSql &= " " & RetVal & " , " & .BDN_DURATIONMINS & " ,"
                sbSql &= " " & .BDN_DURATIONHRS & " ,"
                ' The invariant culture and HH keep the text in step with the Oracle mask. For
                ' example, an ending time of 14:05 is sent as 14:05 and hh24:mi reads it back as
                ' 14:05, not 02:05.
                sbSql &= "             TO_DATE ('" & .BDD_STARTINGHOUR.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi'), "
                sbSql &= "             TO_DATE ('" & .BDD_ENDINGHOUR.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi'), "
                sbSql &= "  ?  "
                sbSql &= "  )"
                sqlCmd.CommandText = sbSql
                sqlCmd.Parameters.Clear()
                sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(.BDC_DAY), DBNull.Value)
                Dim detailSaved As Integer
                detailSaved = sqlCmd.ExecuteNonQuery()
              End With
            Next
          End If
        End If

      Else
        ' Updates the header identified by BH_SLNO, with US_CODE and BHD_EDDATE recording the
        ' saving user and the database time.
        sbSql = " UPDATE CRMBUSINESSHOURS "
        sbSql &= "   SET BHC_NAME = ?, "
        sbSql &= "       BHC_DESC = ?, "
        sbSql &= "       BHC_TYPE = ?, "
        sbSql &= "       BHC_ACTIVE = ?, "
        sbSql &= "       US_CODE = ?, "
        sbSql &= "       BHD_EDDATE = sysdate "
        sbSql &= " WHERE BH_SLNO = " & _CrmBusHrs.BH_SLNO & " "
        sqlCmd.CommandText = sbSql
        sqlCmd.Parameters.Clear()
        sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = _CrmBusHrs.BHC_NAME.Trim
        Dim param1 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
        param1.Value = If(CObj(_CrmBusHrs.BHC_DESC), DBNull.Value)
        sqlCmd.Parameters.Add(param1)
        sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_CrmBusHrs.BHC_TYPE), DBNull.Value)
        sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_CrmBusHrs.BHC_ACTIVE), DBNull.Value)
        sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(_CrmBusHrs.UserCode), DBNull.Value)
        Dim rowsUpdated As Integer
        rowsUpdated = sqlCmd.ExecuteNonQuery()
        ' If no header has this BH_SLNO, no detail work runs, yet the transaction still commits
        ' and the method returns True.
        If rowsUpdated > 0 Then
          If _CrmBusHrs.BHC_TYPE = "SLD" Then
            ' For "SLD", all existing detail rows are deleted and the list is inserted again, so
            ' the list replaces the stored details. When the type is not "SLD", existing detail
            ' rows are left untouched.
            sbSql = " DELETE FROM CRMBUSINESSHRSDETL "
            sbSql &= " WHERE BH_SLNO = " & _CrmBusHrs.BH_SLNO & " "
            sqlCmd.CommandText = sbSql
            sqlCmd.Parameters.Clear()
            sqlCmd.ExecuteNonQuery()


            For Each _CrmBusHrsDetlDto As CrmBusinessHoursDetailDto In _CrmBusHrs.ListDetailDTO
              With _CrmBusHrsDetlDto
                sbSql = "INSERT "
                sbSql &= "INTO CRMBUSINESSHRSDETL "
                sbSql &= "  ( "
                sbSql &= "    BH_SLNO, "
                sbSql &= "    BDN_DURATIONMINS, "
                sbSql &= "    BDN_DURATIONHRS, "
                sbSql &= "    BDD_STARTINGHOUR, "
                sbSql &= "    BDD_ENDINGHOUR, "
                sbSql &= "    BDC_DAY "
                sbSql &= "  ) "
                sbSql &= "  VALUES "
                sbSql &= "  ( "
                ' The existing BH_SLNO is reused as each detail row's link to its header.
                sbSql &= " " & _CrmBusHrs.BH_SLNO & " , " & .BDN_DURATIONMINS & " ,"
                sbSql &= " " & .BDN_DURATIONHRS & " ,"
                sbSql &= "             TO_DATE ('" & .BDD_STARTINGHOUR.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi'), "
                sbSql &= "             TO_DATE ('" & .BDD_ENDINGHOUR.ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi'), "
                sbSql &= " ?  "
                sbSql &= "  )"
                sqlCmd.CommandText = sbSql
                sqlCmd.Parameters.Clear()
                sqlCmd.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(CObj(.BDC_DAY), DBNull.Value)
                Dim detailUpdated As Integer
                detailUpdated = sqlCmd.ExecuteNonQuery()

              End With
            Next
          End If
        End If
      End If


      ' Header and detail writes commit together, so a failing detail row rolls back the header
      ' insert or update as well.
      sqlTrns.Commit()
      sqlCon.Close()
      retsave = True
    Catch ex As Exception

      sqlTrns.Rollback()
      _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      retsave = False
    Finally
      sqlCmd.Dispose()
      sqlCon.Dispose()
    End Try

    Return retsave
  End Function

  ''' <summary>
  ''' Returns every business-hours header with no filter or ordering.
  ''' </summary>
  Public Function GetBusinessHoursList() As DataTable
    Dim _rtVal As DataTable
    Dim _strSql As String = ""
    Dim dtLdl As New DataTable

    Try
      _sqlCon.ConnectionString = _appSetting.GetConnectionString()
      _sqlCon.Open()
      _OleDbCommand.Connection = _sqlCon
      _strSql = "select BH_SLNO,BHC_NAME,BHC_DESC,BHC_TYPE,BHC_ACTIVE from CRMBUSINESSHOURS "
      _OleDbCommand.CommandText = _strSql
      Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
        dtLdl.Load(dr)
      End Using

      _rtVal = dtLdl
      Return _rtVal
    Catch ex As Exception
      _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      ' The caller receives a new exception that carries only the original message, raised after
      ' the error has been logged.
      Throw New Exception(ex.Message)
    Finally
      ' Finally disposes the class-level command and connection rather than only closing them.
      _OleDbCommand.Dispose()
      _sqlCon.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Has the same shape as FillTestDetails but joins SCANRESULT for category type 'R'. BillNo has
  ''' no declared type, so it is passed as Object.
  ''' </summary>
  Public Function FillRadiologyDetails(ByVal BillNo) As DataTable
    Dim _rtVal As DataTable
    Dim _strSql As String = ""
    Dim dtldl As New DataTable


    Try
      _sqlCon.ConnectionString = _appSetting.GetConnectionString()
      _sqlCon.Open()
      _OleDbCommand.Connection = _sqlCon
      _strSql &= "SELECT billmast.BM_NO, "
      _strSql &= "  billmast.BMD_DATE, "
      _strSql &= "  billmast.BMC_SLNO, "
      _strSql &= "  billdetl.PD_CODE, "
      _strSql &= "  prodescription.PD_CODE, "
      _strSql &= "  prodescription.PDC_DESC, "
      _strSql &= "  prodescription.PG_CODE, "
      _strSql &= "  progroup.PGC_DESC, "
      _strSql &= "  progroup.PC_CODE, "
      _strSql &= "  procategory.pc_code, "
      _strSql &= "  procategory.PCC_DESC, "
      _strSql &= "  billdetl.BMC_CNT, "
      ' The aliases give the scan flags the same column names as in FillTestDetails' result, and
      ' PDC_REPTYPE is the constant 'R', so both results share one layout.
      _strSql &= "  NVL(SCANRESULT.SCAN_CHECKED,'N') TSC_CHECKED, "
      _strSql &= "  NVL(SCANRESULT.SCAN_PRINTED,'N') TSC_PRINTED, "
      _strSql &= "  SCANRESULT.TSC_PDCODESUB, "
      _strSql &= "  'R' PDC_REPTYPE "
      _strSql &= "FROM billmast, "
      _strSql &= "  billdetl, "
      _strSql &= "  prodescription, "
      _strSql &= "  procategory, "
      _strSql &= "  progroup, "
      _strSql &= "  SCANRESULT "
      _strSql &= "WHERE billmast.BMC_SLNO   =billdetl.BMC_SLNO "
      _strSql &= "AND billdetl.PD_CODE      =prodescription.PD_CODE "
      _strSql &= "AND PRODESCRIPTION.PG_CODE=progroup.PG_CODE "
      _strSql &= "AND progroup.PC_CODE      =procategory.PC_CODE "
      _strSql &= "AND SCANRESULT.BMC_SLNO   =billmast.BMC_SLNO "
      _strSql &= "AND SCANRESULT.PD_CODE    =billdetl.PD_CODE "
      _strSql &= "AND SCANRESULT.BMC_CNT    =billdetl.BMC_CNT "
      _strSql &= "AND procategory.PCC_TYPE  ='R' "
      _strSql &= "AND billmast.BMC_SLNO     =?"
      _OleDbCommand.CommandText = _strSql
      _OleDbCommand.Parameters.Clear()
      ' BillNo is already Object, so If needs no CObj here. A Nothing bill number is sent as
      ' DBNull, which matches no row.
      _OleDbCommand.Parameters.Add(New OleDbParameter("", OleDbType.VarChar)).Value = If(BillNo, DBNull.Value)
      Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
        dtldl.Load(dr)
      End Using
      _rtVal = dtldl
    Catch ex As Exception
      _appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
    Finally
      _sqlCon.Close()
    End Try
    ' Returns Nothing when the query failed and the error was logged.
    Return _rtVal
  End Function
End Class
