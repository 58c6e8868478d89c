' Extends the data-access class with dental category and procedure-mapping queries, one
' transactional save, and lookups for dental visits, tooth coordinates and referral hospitals.
' Each method opens its own connection from AppSettings, runs parameterized SQL, loads the rows
' into a DataTable, and disposes the command and connection in Finally. On any exception it logs
' through SaveTextToFile and returns Nothing or False, so callers must check the result. Most
' queries filter by the session's HoCode, so they need a live HTTP request with a session. The
' OleDb methods bind values by position through AddText, so the order of calls must match the
' order of the ? marks.
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.IO
Imports System.Web.UI.Page
Imports System.Reflection
Imports System.Data.OracleClient

Partial Public Class DentalOrderingDAL

  ''' <summary>
  ''' OleDb binds ? placeholders by position, not by name, so the names p0, p1, … only keep each
  ''' parameter unique. The order of AddText calls must follow the order of ? in the SQL. Values are
  ''' sent as strings, and Convert.ToString turns Nothing or DBNull into an empty string.
  ''' </summary>
  Private Shared Sub AddText(ByVal cmd As OleDbCommand, ByVal value As Object)
    cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count.ToString(), Convert.ToString(value))
  End Sub

#Region "Dental Category"

  ''' <summary>
  ''' Returns categories of the session hospital whose description contains sWord, ignoring case,
  ''' sorted by description. With all = "N" (the default) only active rows (DCC_STATUS 'Y') come
  ''' back; any other value also returns inactive rows. For example, sWord " cro" binds "%CRO%".
  ''' </summary>
  Public Function GetDentalCategories(Optional ByVal sWord As String = "", Optional ByVal all As String = "N") As DataTable
    Dim _AppSet As New AppSettings
    Dim con As New OleDbConnection
    Dim cmd As New OleDbCommand
    Dim dt As New DataTable

    Try

      con.ConnectionString = _AppSet.GetConnectionString()

      con.Open()
      ' sClinicalUser is shared state of the class, refreshed here; GetDentalOpVisits uses it as a
      ' prefix on table names.
      sClinicalUser = _AppSet.GetClinicalUser()

      cmd.Connection = con

      Dim sSQL As String = ""
      sSQL = " SELECT DCC_DESC,DCC_ALIAS,DC_CODE,DCC_STATUS FROM DENTALCATMAST "
      sSQL += " WHERE "
      sSQL += " UPPER(DCC_DESC) like ? "
      sSQL += " AND DCC_MHCODE=? "
      If all = "N" Then
        sSQL += " AND DCC_STATUS='Y'"
      End If
      sSQL += " ORDER BY DENTALCATMAST.DCC_DESC ASC "

      cmd.CommandText = sSQL
      ' The pattern is trimmed and uppercased to match UPPER(DCC_DESC). An empty sWord gives "%%",
      ' which matches every description.
      AddText(cmd, "%" & sWord.Trim.ToUpper & "%")
      AddText(cmd, HttpContext.Current.Session("HoCode"))

      ' DataTable.Load reads the whole result before the reader is closed by Using.
      Using dr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(dr)
      End Using

      con.Close()
      Return dt
    Catch ex As Exception
      ' The log entry carries the class and method name plus the request's raw URL. Returning
      ' Nothing rather than an empty table lets callers tell a failure from no rows.
      _AppSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      con.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Returns at most 50 active procedures of the session hospital whose description contains sWord,
  ''' in alphabetical order.
  ''' </summary>
  Public Function GetActiveProcedures(Optional ByVal sWord As String = "") As DataTable
    Dim _AppSet As New AppSettings
    Dim con As New OleDbConnection
    Dim cmd As New OleDbCommand
    Dim dt As New DataTable

    Try

      con.ConnectionString = _AppSet.GetConnectionString()
      con.Open()
      sClinicalUser = _AppSet.GetClinicalUser()
      cmd.Connection = con

      Dim sSQL As String = ""
      sSQL = " SELECT * FROM (SELECT PDC_DESC,PD_CODE FROM VW_PRODESCRIPTION WHERE PDC_STATUS='Y'"
      sSQL += " AND VW_PRODESCRIPTION.MH_CODE = ?"
      sSQL += " AND UPPER(PDC_DESC) like ? "
      ' The sort sits in the subquery because Oracle assigns ROWNUM before an ORDER BY at the same
      ' level. Filtering outside keeps the first 50 by description rather than 50 arbitrary rows.
      sSQL += " ORDER BY VW_PRODESCRIPTION.PDC_DESC ASC ) WHERE ROWNUM <= 50 "

      cmd.CommandText = sSQL
      ' MH_CODE comes before the description in this SQL, so HoCode is bound first.
      AddText(cmd, HttpContext.Current.Session("HoCode"))
      AddText(cmd, "%" & sWord.Trim.ToUpper & "%")

      Using dr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(dr)
      End Using

      con.Close()
      Return dt
    Catch ex As Exception
      _AppSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      con.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Saves a category and its procedure mappings in one transaction and returns True on commit or
  ''' False after rollback. An existing DcCode with mode "E" updates the row. Any other case,
  ''' including mode "E" with an unknown code, inserts a new category under a freshly generated
  ''' code, which is written back into _dentDto.DcCode.
  ''' </summary>
  Public Function InsertDentalCategoryList(ByVal _dentDto As Core.DentalCategoryDto, ByVal _dentDtoList As List(Of DentalCategoryItem), Optional ByVal mode As String = "") As Boolean
    Dim oleTrans As OleDbTransaction = Nothing
    Dim oCmd As New OleDbCommand
    Dim oleDbConObj As New OleDbConnection
    Dim _AppSet As New AppSettings
    Dim _setDAL As New SettingsDAL

    Dim dt As New DataTable
    Dim nCode As String = ""

    Dim dCode As String
    Dim sCode As String
    ' dCode is the uppercased first character of the description and serves as the prefix of a new
    ' category code. It runs before Try, so an empty description throws without being logged.
    sCode = _dentDto.CatDesc(0)
    dCode = sCode.ToUpper

    Try
      oleDbConObj.ConnectionString = _AppSet.GetConnectionString()
      oleDbConObj.Open()
      oCmd.Connection = oleDbConObj

      ' Every later statement runs on oCmd, which carries this transaction, so a failure anywhere
      ' undoes the category and mapping changes together.
      oleTrans = oleDbConObj.BeginTransaction()
      oCmd.Transaction = oleTrans

      Dim sSQL As String = " SELECT * FROM DENTALCATMAST WHERE DC_CODE = ? "

      oCmd.CommandText = sSQL
      AddText(oCmd, _dentDto.DcCode)
      Using dr As OleDbDataReader = oCmd.ExecuteReader()
        dt.Load(dr)
      End Using

      If dt.Rows.Count > 0 And mode = "E" Then
        sSQL = " UPDATE DENTALCATMAST SET DCC_ALIAS = ?, "
        sSQL += " DCC_STATUS = ?, "
        sSQL += " DCC_MHCODE = ?, "
        sSQL += " DCC_DESC = ?"
        sSQL += " WHERE DC_CODE = ? "

        oCmd.CommandText = sSQL
        oCmd.Parameters.Clear()
        AddText(oCmd, _dentDto.CatAlias.ToUpper)
        AddText(oCmd, _dentDto.Status)
        AddText(oCmd, HttpContext.Current.Session("HoCode"))
        AddText(oCmd, _dentDto.CatDesc)
        AddText(oCmd, _dentDto.DcCode)
        oCmd.ExecuteNonQuery()
      Else
        oCmd.Parameters.Clear()
        ' The exclusive lock lasts until commit or rollback. Two concurrent saves therefore cannot
        ' read the same maximum and generate the same code.
        oCmd.CommandText = "LOCK TABLE DENTALCATMAST IN EXCLUSIVE MODE"
        oCmd.ExecuteNonQuery()
        ' Takes characters 2–4 of the highest code with the same first letter, adds 1 and
        ' left-pads to 3 digits. For example, prefix "O" with max "O007" gives "008", so the new
        ' code is "O008". Oracle's LPAD cuts longer results to 3 characters, so 999 + 1 yields
        ' "100".
        sSQL = " SELECT LPAD(TO_CHAR(TO_NUMBER(SUBSTR(max(DC_CODE),2,3))+1),3,'0') CODE"
        sSQL += " FROM DENTALCATMAST  "
        sSQL += " WHERE SUBSTR(DC_CODE,1,1)=?"

        oCmd.CommandText = sSQL
        oCmd.Parameters.Clear()
        AddText(oCmd, dCode)
        ' With no code for this prefix, MAX is null and ExecuteScalar gives DBNull. Its ToString
        ' is "", which leads to the "001" branch.
        nCode = oCmd.ExecuteScalar().ToString()
        If nCode <> "" Then

          _dentDto.DcCode = dCode + nCode

        Else
          _dentDto.DcCode = dCode + "001"
        End If

        sSQL = " INSERT INTO DENTALCATMAST(DC_CODE,DCC_DESC,DCC_ALIAS,DCC_STATUS,DCC_MHCODE)"
        sSQL += " VALUES(?,?,?,"
        sSQL += " ?,?) "

        oCmd.CommandText = sSQL
        oCmd.Parameters.Clear()
        AddText(oCmd, _dentDto.DcCode)
        AddText(oCmd, _dentDto.CatDesc.ToUpper)
        AddText(oCmd, _dentDto.CatAlias.ToUpper)
        AddText(oCmd, _dentDto.Status)
        AddText(oCmd, HttpContext.Current.Session("HoCode"))
        oCmd.ExecuteNonQuery()
      End If

      ' Mappings are keyed by procedure and category. An item with CancelVal "C" is only deleted.
      ' Any other item is deleted and then reinserted with the user and SYSDATE, so re-saving an
      ' existing mapping never leaves a duplicate.
      For Each _Item As DentalCategoryItem In _dentDtoList
        oCmd.Parameters.Clear()
        If _Item.CancelVal = "C" Then
          sSQL = " DELETE FROM DENTALPROCMAPPING WHERE PD_CODE = ? AND DC_CODE = ? "
          AddText(oCmd, _Item.ProCode)
          AddText(oCmd, _dentDto.DcCode)
        Else
          sSQL = " DELETE FROM DENTALPROCMAPPING WHERE PD_CODE = ? AND DC_CODE = ? "
          AddText(oCmd, _Item.ProCode)
          AddText(oCmd, _dentDto.DcCode)

          oCmd.CommandText = sSQL
          oCmd.ExecuteNonQuery()

          oCmd.Parameters.Clear()
          sSQL = " INSERT INTO DENTALPROCMAPPING (PD_CODE, DC_CODE, US_CODE, ED_DATE) VALUES(?, "
          sSQL += "?, "
          sSQL += "?, SYSDATE) "
          AddText(oCmd, _Item.ProCode)
          AddText(oCmd, _dentDto.DcCode)
          AddText(oCmd, _dentDto.User)
        End If

        ' Runs the last statement prepared in either branch: the delete for a cancelled item, or
        ' the insert otherwise.
        oCmd.CommandText = sSQL
        oCmd.ExecuteNonQuery()
      Next

      oleTrans.Commit()
      Return True
    Catch ex As Exception
      _AppSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      ' Rollback also releases the table lock taken for code generation.
      If oleTrans IsNot Nothing Then
        If oleTrans IsNot Nothing Then oleTrans.Rollback()
      End If
      Return False
    Finally
      oCmd.Dispose()
      oleDbConObj.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Returns one row per procedure mapped to the category, along with the category's own fields,
  ''' for the session hospital. The joins are inner, so a category without mappings yields an empty
  ''' table rather than its header fields.
  ''' </summary>
  Public Function LoadCatProcedures(ByVal CatCode As String) As DataTable
    Dim _AppSet As New AppSettings
    Dim con As New OleDbConnection
    Dim cmd As New OleDbCommand
    Dim dt As New DataTable
    Dim cr As String = ""

    Try

      con.ConnectionString = _AppSet.GetConnectionString()
      con.Open()
      sClinicalUser = _AppSet.GetClinicalUser()
      cmd.Connection = con

      Dim sSQL As String = ""
      ' Every row carries Cancelled = 0 as a constant column; it is not read from the database.
      sSQL = " SELECT A.DCC_DESC,A.DCC_ALIAS,A.DCC_STATUS,B.PD_CODE ProCode,B.PDC_DESC ProDesc,0 As Cancelled "
      sSQL += " FROM DENTALCATMAST A,PRODESCRIPTION B, DENTALPROCMAPPING C "
      sSQL += " WHERE A.DC_CODE = C.DC_CODE AND B.PD_CODE = C.PD_CODE AND A.DC_CODE = ?"
      sSQL += " AND DCC_MHCODE=? "

      cmd.CommandText = sSQL
      AddText(cmd, CatCode)
      AddText(cmd, HttpContext.Current.Session("HoCode"))

      Using dr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(dr)
      End Using

      con.Close()
      Return dt
    Catch ex As Exception
      _AppSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      con.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Looks for active categories in the session hospital whose description equals CatDesc, ignoring
  ''' case. Despite the name, only DENTALCATMAST is queried. A non-empty CatCode excludes that
  ''' category, so a non-empty result means another active category already uses the description.
  ''' </summary>
  Public Function LoadCatProceduresByDesc(ByVal CatDesc As String, Optional ByVal CatCode As String = "") As DataTable
    Dim _AppSet As New AppSettings
    Dim con As New OleDbConnection
    Dim cmd As New OleDbCommand
    Dim dt As New DataTable
    Dim cr As String = ""

    Try

      con.ConnectionString = _AppSet.GetConnectionString()
      con.Open()
      sClinicalUser = _AppSet.GetClinicalUser()
      cmd.Connection = con

      Dim sSQL As String = ""
      sSQL = " SELECT * FROM DENTALCATMAST WHERE UPPER(DCC_DESC) = ? "
      sSQL += " AND DCC_MHCODE=? "
      ' Parameters are added before the SQL is finished. This works because the optional DC_CODE
      ' placeholder is appended after the first two, keeping positions aligned.
      AddText(cmd, CatDesc.ToUpper)
      AddText(cmd, HttpContext.Current.Session("HoCode"))
      If CatCode <> "" Then
        sSQL += " AND DC_CODE <> ? "
        AddText(cmd, CatCode.ToUpper)
      End If
      sSQL += " AND DCC_STATUS = 'Y' "
      cmd.CommandText = sSQL

      Using dr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(dr)
      End Using

      con.Close()
      Return dt
    Catch ex As Exception
      _AppSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      con.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Returns a patient's consultation visits, newest first, that also have a periodontics consult
  ''' record. Doctor, speciality, hospital description and salutation alias come from joins.
  ''' </summary>
  Public Function GetDentalOpVisits(ByVal PatientNo As String, Optional ByVal DoctorCode As String = "") As DataTable
    Dim _AppSet As New AppSettings
    Dim con As New OleDbConnection
    Dim cmd As New OleDbCommand
    Dim dt As New DataTable
    Dim sSQL As String = ""
    Try
      sClinicalUser = _AppSet.GetClinicalUser()
      con.ConnectionString = _AppSet.GetConnectionString()
      con.Open()

      cmd.Connection = con

      sSQL = "  Select DISTINCT A.OPN_KEY, A.VSC_SLNO VisitSlNo, A.PT_NO PatientNo, A.DO_CODE DoCode, A.VSD_DATE VisitDate," & _
             "A.US_CODE UserCode,A.ENT_DATE EntryDate,initcap(B.DOC_NAME) Doctor,initcap(C.SPC_DESC) Speciality," & _
             "A.OPC_DISPOSAL,MHC_DESC,nvl(E.SAC_ALIAS,'Dr') as SalutAlieas,A.opc_mhcode from  "
      ' sClinicalUser is concatenated into the SQL as a prefix for the consult tables, not bound
      ' as a parameter.
      sSQL = sSQL & " " & sClinicalUser & "oppatientconsult A," & _
             "Doctor B,Speciality C,MULTIHOSPITAL D,salutation E, " & sClinicalUser & "periodonticsconsult F where   "

      ' E.SA_CODE(+) is an Oracle outer join, so doctors without a salutation still appear, and
      ' nvl then supplies 'Dr'. DISTINCT collapses repeats when a visit has several periodontics
      ' rows.
      sSQL += "A.do_code=B.DO_CODE and B.SP_CODE=C.SP_CODE and B.SA_CODE=E.SA_CODE(+) and "
      sSQL += "A.opc_mhcode=D.mh_code AND A.OPN_KEY=F.OPN_KEY and "
      sSQL += "A.PT_NO=? order by A.VSD_DATE desc,opn_key Desc "

      cmd.CommandText = sSQL
      AddText(cmd, PatientNo)

      Using dr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(dr)
      End Using

      con.Close()
      Return dt
    Catch ex As Exception
      _AppSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      con.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Takes a comma-separated list of tooth aliases and returns the stored coordinates for each
  ''' match.
  ''' </summary>
  Public Function GetMultipleToothCoordinates(ByVal teethno As String) As DataTable
    Dim _AppSet As New AppSettings
    Dim con As New OleDbConnection
    Dim cmd As New OleDbCommand
    Dim dt As New DataTable
    Dim sSQL As String = ""

    Try
      con.ConnectionString = _AppSet.GetConnectionString()
      con.Open()
      sClinicalUser = _AppSet.GetClinicalUser()
      cmd.Connection = con
      ' One ? is generated per item and each item is bound in the same order. For example, "11,12"
      ' produces IN (?,?) with p0 = "11" and p1 = "12". Items are not trimmed, so "11, 12" binds "
      ' 12".
      Dim teeth As String() = teethno.Split(","c)
      Dim marks(teeth.Length - 1) As String
      For i As Integer = 0 To teeth.Length - 1
        marks(i) = "?"
        AddText(cmd, teeth(i))
      Next

      sSQL = " SELECT PDC_COORDINATE MSTCOORDS from PRODENTALMAST "
      sSQL += " WHERE PDC_ALIAS in (" & String.Join(",", marks) & ")"

      cmd.CommandText = sSQL

      Using dr As OleDbDataReader = cmd.ExecuteReader
        dt.Load(dr)
      End Using

      con.Close()
      Return dt
    Catch ex As Exception
      _AppSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      con.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Uses OracleClient with a separate connection string and a named :rhCode parameter instead of
  ''' OleDb's positional ?.
  ''' </summary>
  Public Function GetRefHosp(Optional ByVal rhcode As String = "") As DataTable
    Dim _AppSet As New AppSettings
    Dim con As New OracleConnection
    Dim cmd As New OracleCommand
    Dim dt As New DataTable
    Dim sSQL As String = ""

    Try
      con.ConnectionString = _AppSet.GetConnectionStringForFunc()
      con.Open()

      cmd.Connection = con

      ' An empty rhcode returns every referral hospital; otherwise only the row with that RH_CODE.
      If rhcode = "" Then
        sSQL = "SELECT RH_CODE, LB_CODE, RHC_ALIAS, RHC_DESC, RO_CODE FROM REFHOSP"
      Else
        sSQL = "SELECT RH_CODE, LB_CODE, RHC_ALIAS, RHC_DESC, RO_CODE FROM REFHOSP WHERE RH_CODE=:rhCode"
        cmd.Parameters.AddWithValue("rhCode", rhcode)
      End If

      cmd.CommandText = sSQL

      Using dr As OracleDataReader = cmd.ExecuteReader
        dt.Load(dr)
      End Using

      con.Close()

      Return dt
    Catch ex As Exception
      _AppSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      con.Dispose()
    End Try

  End Function

#End Region


End Class
