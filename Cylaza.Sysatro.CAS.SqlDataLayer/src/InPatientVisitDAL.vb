' Reads and updates in-patient doctor-visit records in an Oracle database over OleDb. It covers
' visit types and rates, per-admission visit lists and summaries, duplicate and doctor-group
' checks, and the edit and cancel of a single visit. Each method that queries directly opens its
' own connection from AppSettings.GetConnectionString, builds SQL text, and disposes the command
' and connection in Finally, so no connection outlives a call. Hospital scope and audit user codes
' come from the HttpContext session, so the methods need a live web request. Edit and cancel run
' their steps inside one OleDbTransaction and adjust the admission's CREDIT_GIVEN in IPCREDITLIMIT
' before committing.
#Region "Namespace"

Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

#End Region

#Region "Class"
''' <summary>
''' Holds no fields, so an instance carries no state between calls. Most quoted text values in the
''' SQL pass through SqlText, and values bound to '?' placeholders pass through DbValue.
''' </summary>
Public Class InPatientVisitDAL

#Region "Function"

  ''' <summary>
  ''' Returns active visit types (VSC_STATUS 'Y') sorted by description. spsilCondition is appended
  ''' verbatim after AND, so it must be a complete SQL predicate such as VISITYPE.VSC_CONSULT = 'Y'.
  ''' An empty string adds nothing. On any error the exception is logged and Nothing is returned,
  ''' which callers must tell apart from an empty table.
  ''' </summary>
  Public Function GetVisitTypeAsDt(Optional ByVal spsilCondition As String = "") As DataTable
    Dim sqlCon As OleDbConnection
    Dim cmd As New OleDbCommand
    sqlCon = New OleDbConnection
    Dim SQLSelect As String = ""
    Dim ResultDt As New DataTable
    Dim appSetting As New AppSettings
    Try

      sqlCon.ConnectionString = appSetting.GetConnectionString
      sqlCon.Open()
      cmd.Connection = sqlCon

      SQLSelect = "SELECT VISITYPE.VS_CODE ,VISITYPE.VSC_DESC ,VISITYPE.VSC_ALIAS,VISITYPE.VSC_CONSULT"
      SQLSelect &= " FROM VISITYPE"
      SQLSelect &= " WHERE ( VISITYPE.VSC_STATUS = 'Y' )"
      ' The length test keeps the WHERE clause valid when no extra condition is given. An explicit
      ' Nothing argument throws here and ends in the Catch with a Nothing result.
      If spsilCondition.Length > 0 Then
        SQLSelect &= " AND " & spsilCondition
      End If
      SQLSelect &= " ORDER BY VISITYPE.VSC_DESC ASC  "

      cmd.CommandText = SQLSelect

      ' DataTable.Load reads every row and takes its column names from the SQL names or aliases.
      ' The Using block closes the reader before Finally disposes the connection.
      Using rdr As OleDbDataReader = cmd.ExecuteReader()
        ResultDt.Load(rdr)
      End Using

      Return ResultDt

    Catch ex As Exception
      ' The log text joins the declaring type, the method name, the message and the current
      ' request's RawUrl. HttpContext.Current must be present, or building this message itself
      ' throws from inside the Catch.
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      ' Finally runs after the Return inside Try as well, so the command and connection are
      ' released on both the success and the failure path.
      cmd.Dispose()
      sqlCon.Dispose()

    End Try

  End Function
  ''' <summary>
  ''' Delegates entirely to DoctorDAL.GetDoctorAsDt and opens no connection here. Only exceptions
  ''' escaping that call are logged, after which Nothing is returned.
  ''' </summary>
  Public Function getVisitDoctorAsDt() As DataTable
    Dim classDAL As New AppSettings
    Try
      Dim objDoctor As New DoctorDAL
      Return objDoctor.GetDoctorAsDt

    Catch ex As Exception
      classDAL.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    End Try

  End Function
  ''' <summary>
  ''' Looks up the VISIRATE row for one doctor and visit type in the session hospital (key HoCode).
  ''' Its first- and second-visit rates are exposed as FstVisitRate and SecVisitRate. An empty table
  ''' means no rate exists for that pair, while Nothing means the query failed.
  ''' </summary>
  Public Function DocVisitCharge(ByVal DoCode As String, ByVal VsCode As String) As DataTable
    Dim sqlCon As OleDbConnection
    Dim cmd As New OleDbCommand
    sqlCon = New OleDbConnection
    Dim SQLSelect As String = ""
    Dim ResultDt As New DataTable
    Dim appSetting As New AppSettings
    Try

      sqlCon.ConnectionString = appSetting.GetConnectionString
      sqlCon.Open()
      cmd.Connection = sqlCon

      SQLSelect = "SELECT"
      SQLSelect &= " VS_CODE VisitCode,"
      SQLSelect &= " DO_CODE DoctorCode,"
      SQLSelect &= " VSN_RATE FstVisitRate,"
      SQLSelect &= " VSN_SECOUNDRATE SecVisitRate"
      SQLSelect &= " FROM visirate"
      SQLSelect &= " WHERE do_code ='" & SqlText(DoCode) & "'"
      SQLSelect &= " AND  vs_code ='" & SqlText(VsCode) & "'"
      ' The session value goes through SqlText, so a missing entry becomes an empty literal.
      ' Oracle treats '' as NULL and an equality with NULL matches nothing, so the result is an
      ' empty table rather than an exception.
      SQLSelect &= " AND  VSC_MHCODE ='" & SqlText(HttpContext.Current.Session().Item("HoCode")) & "'"
      cmd.CommandText = SQLSelect

      Using rdr As OleDbDataReader = cmd.ExecuteReader()
        ResultDt.Load(rdr)
      End Using

      Return ResultDt

    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      sqlCon.Dispose()

    End Try

  End Function

  ''' <summary>
  ''' Counts the visits of one admission to one doctor. NVL maps a null VSC_CANCEL to 'N', so only
  ''' rows flagged 'C' are left out and every other value counts. Unlike the other readers, this
  ''' method rethrows after logging, so a database failure reaches the caller instead of becoming a
  ''' count.
  ''' </summary>
  Public Function PatientVisitedCount(ByVal InPatientCode As String, ByVal DocCode As String) As Integer
    Dim classDAL As New AppSettings
    Dim oleDbCmd As New OleDbCommand
    Dim oleDbCon As New OleDbConnection
    Dim strSql As String = ""
    Try
      Dim VisitCount As Integer
      oleDbCon.ConnectionString = classDAL.GetConnectionString
      oleDbCon.Open()
      oleDbCmd.Connection = oleDbCon
      strSql = "SELECT count ( ip_no)"
      strSql &= " FROM patvisit"
      strSql &= " WHERE ip_no ='" & SqlText(InPatientCode) & "' and do_code ='" & SqlText(DocCode) & "' and nvl(VSC_CANCEL,'N') <> 'C'"
      oleDbCmd.CommandText = strSql
      ' An aggregate without GROUP BY always yields one row, so ExecuteScalar returns a number
      ' even for an admission with no visits, e.g. 0.
      VisitCount = oleDbCmd.ExecuteScalar()
      Return VisitCount
    Catch ex As Exception
      classDAL.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Throw
    Finally
      oleDbCmd.Dispose()
      oleDbCon.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Lists every visit of one admission, newest first, with doctor, visit type, discount, co-pay,
  ''' tax and the recording user's name. vsdDate narrows the list to one calendar day; its default
  ''' Nothing equals Date.MinValue and keeps all dates. sFrom "VE" keeps only rows whose VSC_CANCEL
  ''' is null, and any other value keeps cancelled visits too. DoctorGroupCheck calls this with
  ''' today's date and "VE".
  ''' </summary>
  Public Function GetPatientVisitList(ByVal InPatientCode As String, Optional ByVal vsdDate As Date = Nothing, Optional ByVal sFrom As String = "") As DataTable
    Dim sqlCon As OleDbConnection
    Dim cmd As New OleDbCommand
    sqlCon = New OleDbConnection
    Dim SQLSelect As String = ""
    Dim ResultDt As New DataTable
    Dim appSetting As New AppSettings
    Try

      sqlCon.ConnectionString = appSetting.GetConnectionString
      sqlCon.Open()
      cmd.Connection = sqlCon

      SQLSelect = "SELECT "
      SQLSelect &= " VISITYPE.VS_CODE VisitCode,"
      SQLSelect &= " VISITYPE.VSC_DESC VisitDesc,"
      SQLSelect &= " VISITYPE.VSC_ALIAS VisitAlias,"
      SQLSelect &= " DOCTOR.DO_CODE DocCode,"
      SQLSelect &= " DOCTOR.DOC_NAME DocName,"
      SQLSelect &= " PATVISIT.PT_NO PatientCode,"
      SQLSelect &= " PATVISIT.IP_NO InPatientNo,"
      SQLSelect &= " PATVISIT.VSD_DATE VisitDate,"
      SQLSelect &= " PATVISIT.VSN_RATE VisitRate,"
      SQLSelect &= " PATVISIT.VSN_DISPER DiscountPrsnt,"
      SQLSelect &= " PATVISIT.VSN_DISAMT DiscountAmt, "
      SQLSelect &= " PATVISIT.VSN_COPAYMENTPER CoPayPersnt,"
      ' NETAMOUNT treats a null rate or discount as 0. A rate of 500 with no discount gives 500; a
      ' rate of 500 with discount 50 gives 450.
      SQLSelect &= "(NVL(PATVISIT.VSN_RATE,0) - NVL(PATVISIT.VSN_DISAMT,0)) NETAMOUNT, "
      SQLSelect &= " nvl(PATVISIT.VSN_TOTTAX,0) taxamount,"
      SQLSelect &= " PATVISIT.VSN_COPAYMENT CoPayAmt,"
      SQLSelect &= " PATVISIT.VSC_CANCEL VisitCancel,"
      SQLSelect &= " PATVISIT.VS_SLNO VisitSlNo, "
      SQLSelect &= " PATVISIT.VSC_CONSULT Consult,"
      SQLSelect &= " NVL(PATVISIT.RPC_SCHEME,'N') RpcScheme,"
      SQLSelect &= " PATVISIT.INS_SLNO InsurnsSlNo,"
      SQLSelect &= " DISCOUNTAUTHORITY.DAC_DESC authority,"
      SQLSelect &= " PATVISIT.SVC_PACKAGE SVC_PACKAGE,"
      SQLSelect &= " PATVISIT.VSC_PKCODE VSC_PKCODE,"
      SQLSelect &= " PATVISIT.DA_CODE Authority,"
      SQLSelect &= " PATVISIT.DC_CODE DC_CODE,"
      SQLSelect &= " DISCOUNTCATEGORY.DCC_DESC Category, NVL(USERS.USC_REALNAME,USERS.USC_NAME) UserName "
      ' The (+) markers below make DISCOUNTAUTHORITY, DISCOUNTCATEGORY and USERS outer joins, so a
      ' visit without an authority, category or user still appears with null descriptions. DOCTOR
      ' and VISITYPE are inner joins, so a visit whose doctor or visit type has no match is
      ' dropped.
      SQLSelect &= " FROM PATVISIT,VISITYPE,DOCTOR,DISCOUNTAUTHORITY,DISCOUNTCATEGORY,USERS "
      SQLSelect &= " WHERE PATVISIT.IP_NO ='" & SqlText(InPatientCode) & "'"
      ' The filter spans 00:00:00 to 23:59:59 of vsdDate. It is formatted with the invariant
      ' culture so the text matches the dd/MM/yyyy mask; day 5 of month 3 becomes 05/03/<year>
      ' 00:00:00 through 05/03/<year> 23:59:59.
      If vsdDate <> Date.MinValue Then
        SQLSelect &= " AND PATVISIT.VSD_DATE BETWEEN TO_DATE ('" & vsdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
        SQLSelect &= " AND TO_DATE ('" & vsdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
      End If
      SQLSelect &= " AND PATVISIT.DO_CODE=DOCTOR.DO_CODE"
      SQLSelect &= " AND	PATVISIT.DA_CODE=DISCOUNTAUTHORITY.DA_CODE(+)"
      SQLSelect &= " AND	PATVISIT.DC_CODE=DISCOUNTCATEGORY.DC_CODE(+)"
      SQLSelect &= " AND	PATVISIT.US_CODE=USERS.US_CODE(+)"
      SQLSelect &= " AND PATVISIT.VS_CODE=VISITYPE.VS_CODE"
      If sFrom = "VE" Then
        SQLSelect &= " AND PATVISIT.VSC_CANCEL IS NULL"
      End If
      SQLSelect &= " order by PATVISIT.VSD_DATE desc "

      cmd.CommandText = SQLSelect

      Using rdr As OleDbDataReader = cmd.ExecuteReader()
        ResultDt.Load(rdr)
      End Using

      Return ResultDt

    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      sqlCon.Dispose()

    End Try

  End Function

  ''' <summary>
  ''' Check Doctor -grouping by ipserial of pysician, if a doctor added to another docotor, 
  ''' and previously enterd visit of added doctor  . at that time added doctor is returned that massge to UI
  ''' And After saving Do not allow to added doctor 
  ''' </summary>
  Public Function DoctorGroupCheck(ByVal InPatientCode As String, ByVal DocCode As String) As String
    ' GetPatientVisitList opens its own connection, and the one opened here serves only the
    ' per-row function calls. With no visits today the result is "N". When visits exist, each
    ' row's doctor is checked against DocCode through chk_doctor_group, and the first "Y" returns
    ' at once. If no row gives "Y", the result is whatever the function returned for the last row.
    ' Any failure, including a Nothing list whose Rows access throws, is logged and returned as an
    ' empty string.
    Dim classDAL As New AppSettings
    Dim oleDbCmd As New OleDbCommand
    Dim oleDbCon As New OleDbConnection
    Dim result As String
    Dim dt As DataTable
    Dim strSql As String = ""
    Dim validDocc As String = ""

    Try
      oleDbCon.ConnectionString = classDAL.GetConnectionString
      oleDbCon.Open()
      oleDbCmd.Connection = oleDbCon
      dt = New DataTable
      dt = GetPatientVisitList(InPatientCode, Date.Today, "VE")

      If dt.Rows.Count > 0 Then
        For Each dr As DataRow In dt.Rows
          ' dr("DocCode") depends on the alias chosen in GetPatientVisitList, so renaming that
          ' alias breaks this lookup.
          strSql = "select chk_doctor_group(" & "'" & SqlText(DocCode) & "'" & " ," & "'" & SqlText(dr("DocCode")) & "'" & ") from dual"
          oleDbCmd.CommandText = strSql
          validDocc = oleDbCmd.ExecuteScalar
          If (validDocc = "Y") Then
            result = validDocc
            Return result
          End If
        Next
      Else
        validDocc = "N"
      End If
      result = validDocc
      Return result
    Catch ex As Exception
      classDAL.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return ""
    Finally
      oleDbCmd.Dispose()
      oleDbCon.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Fills the passed DTO from the visit whose VS_SLNO equals its VisitSlno and returns the same
  ''' instance. Only row 0 is read. With no matching row, Rows(0) throws before any assignment, the
  ''' error is logged and the DTO comes back as it was passed. Columns that are null leave the DTO's
  ''' existing values in place, except SVC_PACKAGE and VSC_PKCODE, which become "".
  ''' </summary>
  Public Function getVisitDetails(ByVal _inPatientVisitDto As InPatientVisitDto) As InPatientVisitDto
    Dim sqlCon As OleDbConnection
    Dim cmd As New OleDbCommand
    sqlCon = New OleDbConnection
    Dim SQLSelect As String = ""
    Dim ResultDt As New DataTable
    Dim appSetting As New AppSettings

    Try
      sqlCon.ConnectionString = appSetting.GetConnectionString
      sqlCon.Open()
      cmd.Connection = sqlCon

      SQLSelect = "SELECT"
      SQLSelect &= " VISITYPE.VS_CODE VisitCode,"
      SQLSelect &= " VISITYPE.VSC_DESC VisitDesc,"
      SQLSelect &= " VISITYPE.VSC_ALIAS VisitAlias,"
      SQLSelect &= " DOCTOR.DO_CODE DocCode,"
      SQLSelect &= " DOCTOR.DOC_NAME DocName,"
      SQLSelect &= " PATVISIT.PT_NO PatientCode,"
      SQLSelect &= " PATVISIT.IP_NO InPatientCode,"
      SQLSelect &= " PATVISIT.VSD_DATE VisitDate,"
      SQLSelect &= " PATVISIT.VSN_RATE VisitRate,"
      SQLSelect &= " PATVISIT.VSN_DISPER DiscountPrsnt,"
      SQLSelect &= " PATVISIT.VSN_DISAMT DiscountAmt, "
      SQLSelect &= " PATVISIT.VSN_COPAYMENTPER CoPayPersnt,"
      SQLSelect &= " PATVISIT.VSN_COPAYMENT CoPayAmt,"
      SQLSelect &= " PATVISIT.VSC_CANCEL VisitCancel,"
      SQLSelect &= " PATVISIT.VS_SLNO VisitSlNo, "
      SQLSelect &= " PATVISIT.VSC_CONSULT Consult,"
      SQLSelect &= " NVL(PATVISIT.RPC_SCHEME,'N') RpcScheme,"
      SQLSelect &= " PATVISIT.INS_SLNO InsurnsSlNo,"
      SQLSelect &= " DISCOUNTAUTHORITY.DAC_DESC authority,"
      SQLSelect &= " PATVISIT.SVC_PACKAGE SVC_PACKAGE,"
      SQLSelect &= " PATVISIT.VSC_PKCODE VSC_PKCODE,"
      SQLSelect &= " PATVISIT.DA_CODE DA_CODE,"
      SQLSelect &= " PATVISIT.DC_CODE DC_CODE,"
      SQLSelect &= " DISCOUNTCATEGORY.DCC_DESC Category, "
      SQLSelect &= " PATVISIT.VSC_TAXCODE TaxCode, "
      SQLSelect &= " PATVISIT.VSN_TAXPER TaxPer, "
      SQLSelect &= " PATVISIT.VSN_TOTTAX TotTax, "
      SQLSelect &= " PATVISIT.VSN_TOTTAXCH TotTaxCh, "
      SQLSelect &= " PATVISIT.VSN_TOTTAXCR TotTaxCr, "
      SQLSelect &= " NVL(PATVISIT.VSC_TAXONNET,'N') TaxOnNet, "
      SQLSelect &= " TAX.TXC_DESC TxcDesc,NVL(VISIRATE.VSN_TAXSPLITPER,0)VSN_TAXSPLITPER "
      ' TAX and VISIRATE are outer joins, so a visit without a tax code or rate row still returns.
      ' The VISIRATE join matches on visit type and doctor only, and NVL turns a missing split
      ' percentage into 0.
      SQLSelect &= " FROM PATVISIT,VISITYPE,DOCTOR,DISCOUNTAUTHORITY,DISCOUNTCATEGORY,TAX,VISIRATE "
      SQLSelect &= " WHERE PATVISIT.VS_SLNO ='" & SqlText(_inPatientVisitDto.VisitSlno) & "'"
      SQLSelect &= " AND PATVISIT.DO_CODE=DOCTOR.DO_CODE"
      SQLSelect &= " AND	PATVISIT.DA_CODE=DISCOUNTAUTHORITY.DA_CODE(+)"
      SQLSelect &= " AND	PATVISIT.DC_CODE=DISCOUNTCATEGORY.DC_CODE(+)"
      SQLSelect &= " AND PATVISIT.VS_CODE=VISITYPE.VS_CODE"
      SQLSelect &= " AND	PATVISIT.VSC_TAXCODE=TAX.TX_CODE(+)"
      SQLSelect &= " AND	PATVISIT.VS_CODE=VISIRATE.VS_CODE(+)"
      SQLSelect &= " AND	PATVISIT.DO_CODE=VISIRATE.DO_CODE(+)"

      cmd.CommandText = SQLSelect

      Using rdr As OleDbDataReader = cmd.ExecuteReader()
        ResultDt.Load(rdr)
      End Using
      ' These five fields have no DBNull check. A null visit date, code, description, doctor code
      ' or doctor name raises a cast error, and the method returns the DTO with only the fields
      ' set before that point.
      _inPatientVisitDto.VisitDate = ResultDt.Rows(0).Item("VisitDate")
      _inPatientVisitDto.VisitCode = ResultDt.Rows(0).Item("VisitCode")
      _inPatientVisitDto.VisitDesc = ResultDt.Rows(0).Item("VisitDesc")
      _inPatientVisitDto.DoctorCode = ResultDt.Rows(0).Item("DocCode")
      _inPatientVisitDto.DoctorName = ResultDt.Rows(0).Item("DocName")
      If Not IsDBNull(ResultDt.Rows(0).Item("PatientCode")) Then _inPatientVisitDto.PatientCode = ResultDt.Rows(0).Item("PatientCode")
      If Not IsDBNull(ResultDt.Rows(0).Item("InPatientCode")) Then _inPatientVisitDto.InPatientNo = ResultDt.Rows(0).Item("InPatientCode")
      If Not IsDBNull(ResultDt.Rows(0).Item("VisitRate")) Then _inPatientVisitDto.VisitRate = ResultDt.Rows(0).Item("VisitRate")
      ' The discount amount is copied only when the discount percentage is non-null. The next line
      ' does the same for the co-pay amount, based on the co-pay percentage. The amounts
      ' themselves are not checked.
      If Not IsDBNull(ResultDt.Rows(0).Item("DiscountPrsnt")) Then _inPatientVisitDto.DiscountPerecnt = ResultDt.Rows(0).Item("DiscountPrsnt") : _inPatientVisitDto.DiscountAmount = ResultDt.Rows(0).Item("DiscountAmt")
      If Not IsDBNull(ResultDt.Rows(0).Item("CoPayPersnt")) Then _inPatientVisitDto.CoPayPersent = ResultDt.Rows(0).Item("CoPayPersnt") : _inPatientVisitDto.CoPayAmount = ResultDt.Rows(0).Item("CoPayAmt")
      If Not IsDBNull(ResultDt.Rows(0).Item("VisitCancel")) Then _inPatientVisitDto.VisitCancel = ResultDt.Rows(0).Item("VisitCancel")
      If Not IsDBNull(ResultDt.Rows(0).Item("Consult")) Then _inPatientVisitDto.VisitConsult = ResultDt.Rows(0).Item("Consult")
      If Not IsDBNull(ResultDt.Rows(0).Item("InsurnsSlNo")) Then _inPatientVisitDto.InsurSlNo = (ResultDt.Rows(0).Item("InsurnsSlNo"))
      If Not IsDBNull(ResultDt.Rows(0).Item("RpcScheme")) Then _inPatientVisitDto.RpcSchem = (ResultDt.Rows(0).Item("RpcScheme"))
      If Not IsDBNull(ResultDt.Rows(0).Item("DA_CODE")) Then _inPatientVisitDto.Da_Code = (ResultDt.Rows(0).Item("DA_CODE"))
      If Not IsDBNull(ResultDt.Rows(0).Item("Authority")) Then _inPatientVisitDto.Authority = (ResultDt.Rows(0).Item("Authority"))

      ' The single-line If ... Else resets these two fields to "" on null. EditPatientVisit writes
      ' them back into PATVISIT.
      If Not IsDBNull(ResultDt.Rows(0).Item("SVC_PACKAGE")) Then _inPatientVisitDto.SVC_PACKAGE = ResultDt.Rows(0).Item("SVC_PACKAGE") Else _inPatientVisitDto.SVC_PACKAGE = ""
      If Not IsDBNull(ResultDt.Rows(0).Item("VSC_PKCODE")) Then _inPatientVisitDto.VSC_PKCODE = ResultDt.Rows(0).Item("VSC_PKCODE") Else _inPatientVisitDto.VSC_PKCODE = ""
      If Not IsDBNull(ResultDt.Rows(0).Item("DC_CODE")) Then _inPatientVisitDto.DC_Code = (ResultDt.Rows(0).Item("DC_CODE"))
      If Not IsDBNull(ResultDt.Rows(0).Item("Category")) Then _inPatientVisitDto.Category = (ResultDt.Rows(0).Item("Category"))
      If Not IsDBNull(ResultDt.Rows(0).Item("TaxCode")) Then _inPatientVisitDto.TaxCode = (ResultDt.Rows(0).Item("TaxCode"))
      ' A zero split, which NVL also gives for a missing VISIRATE row, leaves TaxSplitPer as the
      ' DTO already had it rather than writing 0.
      If Not IsDBNull(ResultDt.Rows(0).Item("VSN_TAXSPLITPER")) Then
        If Convert.ToDouble(ResultDt.Rows(0).Item("VSN_TAXSPLITPER")) > 0 Then
          _inPatientVisitDto.TaxSplitPer = (ResultDt.Rows(0).Item("VSN_TAXSPLITPER"))
        End If
      End If
      If Not IsDBNull(ResultDt.Rows(0).Item("TxcDesc")) Then _inPatientVisitDto.TaxDesc = (ResultDt.Rows(0).Item("TxcDesc"))
      If Not IsDBNull(ResultDt.Rows(0).Item("TaxPer")) Then _inPatientVisitDto.TaxPer = (ResultDt.Rows(0).Item("TaxPer"))
      If Not IsDBNull(ResultDt.Rows(0).Item("TotTax")) Then _inPatientVisitDto.TotTax = (ResultDt.Rows(0).Item("TotTax"))
      If Not IsDBNull(ResultDt.Rows(0).Item("TotTaxCh")) Then _inPatientVisitDto.TotTaxCh = (ResultDt.Rows(0).Item("TotTaxCh"))
      If Not IsDBNull(ResultDt.Rows(0).Item("TotTaxCr")) Then _inPatientVisitDto.TotTaxCr = (ResultDt.Rows(0).Item("TotTaxCr"))
      If Not IsDBNull(ResultDt.Rows(0).Item("TaxOnNet")) Then _inPatientVisitDto.TaxOnNet = (ResultDt.Rows(0).Item("TaxOnNet"))

      Return _inPatientVisitDto

    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return _inPatientVisitDto

    Finally
      cmd.Dispose()
      sqlCon.Dispose()

    End Try

  End Function

  ''' <summary>
  ''' Cancels one visit in a single transaction. It flags the PATVISIT row 'C' with the outlet and
  ''' writes an APPLOG audit row. When creditLmtPntNo is given, it calls DISC_CHECK with the old
  ''' discount. For a visit under RPC_SCHEME 'Y' whose admission has a positive credit limit, it
  ''' lowers CREDIT_GIVEN by the visit's net amount. Returns the text "True" after commit, or
  ''' "False" after a logged error with nothing committed.
  ''' </summary>
  Public Function CancelPatientVisit(ByVal OutLetCode As String, ByVal VisitSlno As String, ByVal PtNo As String, ByVal DrFee As String, ByVal Reason As String, Optional ByVal creditLmtPntNo As String = "") As String
    Dim oleDbCmd As New OleDbCommand
    Dim oleDbCon As New OleDbConnection
    Dim oTrans As OleDbTransaction
    Dim result As String
    Dim strSql As String = ""
    Dim appSetting As New AppSettings
    Dim UpdatedIp As Integer
    Dim OldDiscAmt As String = "0"
    Dim DiscAmt As Double = 0
    Dim cnt As String
    Dim IpSlNo As String = ""
    Dim dtVisitDetails As New DataTable
    Dim dt As New DataTable
    Dim NetAmount As Double = 0
    Dim newCreditGiven As Double = 0
    Dim OldCreditGiven As Double = 0
    Try

      oleDbCon.ConnectionString = appSetting.GetConnectionString
      oleDbCon.Open()
      oleDbCmd.Connection = oleDbCon

      oTrans = oleDbCon.BeginTransaction
      ' The command must carry the pending transaction; OleDb refuses to run a command on a
      ' connection with an open local transaction unless Transaction is set.
      oleDbCmd.Transaction = oTrans
      ' The old discount must be read before the UPDATE below. This query keeps only rows whose
      ' NVL(VSC_CANCEL,'N') is 'N', so it would find nothing once the row is flagged 'C'. Without
      ' creditLmtPntNo, OldDiscAmt stays "0".
      If creditLmtPntNo <> "" Then
        strSql = "SELECT NVL(VSN_DISAMT,0) As VSN_DISAMT FROM PATVISIT WHERE VS_SLNO = '" & SqlText(VisitSlno) & "' AND NVL(VSC_CANCEL,'N') = 'N'"
        oleDbCmd.CommandText = strSql
        OldDiscAmt = oleDbCmd.ExecuteScalar
      End If


      ' The affected-row count is not checked here, so a VisitSlno that matches no row still moves
      ' on to the audit insert and the commit.
      strSql = "UPDATE PATVISIT SET VSC_CANCEL = 'C', OU_CODE='" & SqlText(OutLetCode) & "' WHERE VS_SLNO = '" & SqlText(VisitSlno) & "' "
      oleDbCmd.CommandText = strSql
      UpdatedIp = oleDbCmd.ExecuteNonQuery()

      '--------------- CREDIT LIMIT UPDATION ------------------
      strSql = "SELECT IP_NO,(NVL(VSN_RATE,0)-NVL(VSN_DISAMT,0)) NETAMOUNT FROM  PATVISIT WHERE RPC_SCHEME='Y' AND VS_SLNO = '" & SqlText(VisitSlno) & "' "
      ' This read runs after the cancel flag is set but does not filter on VSC_CANCEL, so it still
      ' finds the row. It returns a row only when RPC_SCHEME is 'Y', and that is what turns on the
      ' credit step below through IpSlNo.
      oleDbCmd.CommandText = strSql
      Using rdr As OleDbDataReader = oleDbCmd.ExecuteReader()
        dtVisitDetails.Load(rdr)
      End Using
      If Not IsNothing(dtVisitDetails) AndAlso dtVisitDetails.Rows.Count > 0 Then
        ' A null IP_NO becomes "", which skips the credit step, and a null net amount becomes 0.
        IpSlNo = If(IsDBNull(dtVisitDetails.Rows(0).Item("IP_NO")), "", dtVisitDetails.Rows(0).Item("IP_NO"))
        NetAmount = If(IsDBNull(dtVisitDetails.Rows(0).Item("NETAMOUNT")), 0, dtVisitDetails.Rows(0).Item("NETAMOUNT"))
      End If
      strSql = ""

      ' The audit row records PtNo both as the document number and as the patient, and DrFee as
      ' both the before and after values with action 'C'. It also stores the reason, the session
      ' user as both user and creator, the session hospital code and the client IP from
      ' AppSettings. System.Environment.UserName is the operating-system account of the running
      ' server thread, not the web user.
      strSql &= " INSERT INTO APPLOG ( APC_MODULE, APD_DATE, APC_DOCNO, APD_DOCDATE, APC_TYPE, APC_BEFORE, APC_ACTION,APC_AFTER,PT_NO,US_CODE, APC_REASON,    "
      strSql &= "  CREATED_US_CODE, APC_MHCODE, apc_machine, apc_osuser, apc_modulefrom) "
      strSql &= "VALUES (  "
      strSql &= " 'NS',  "
      strSql &= " sysdate,"
      strSql &= " '" & SqlText(PtNo) & "',  "
      strSql &= " sysdate,"
      strSql &= " 'DAILY VISIT ENTRY',  "
      strSql &= " '" & SqlText(DrFee) & "', "
      strSql &= " 'C',  "
      strSql &= " '" & SqlText(DrFee) & "',  "
      strSql &= " '" & SqlText(PtNo) & "', "
      strSql &= " '" & SqlText(HttpContext.Current.Session().Item("UserCode")) & "', "
      strSql &= " '" & SqlText(Reason) & "', "
      strSql &= " '" & SqlText(HttpContext.Current.Session().Item("UserCode")) & "', "
      strSql &= " '" & SqlText(HttpContext.Current.Session().Item("Hocode")) & "', "
      strSql &= " '" & SqlText(appSetting.GetClientIPAddress) & "', "
      strSql &= " '" & SqlText(System.Environment.UserName) & "',"
      strSql &= " 'NS' ) "

      oleDbCmd.CommandText = strSql
      oleDbCmd.ExecuteNonQuery()

      '--------------- CREDIT LIMIT UPDATION ------------------
      If creditLmtPntNo <> "" Then
        ' OldDiscAmt is text compared with 0, so VB compares it as a number. "0" skips the call; a
        ' value such as 25.5 runs DISC_CHECK with 25.5, 0 and today's date in dd/MM/yyyy form.
        If OldDiscAmt <> 0 Then

          strSql = " declare"
          strSql &= "  result number;"
          strSql &= "  begin"
          strSql &= "  result := DISC_CHECK('" & SqlText(creditLmtPntNo) & "'," & CDec(OldDiscAmt).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",0,to_date('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'));"
          strSql &= "  end;"
          oleDbCmd.CommandText = strSql
          cnt = oleDbCmd.ExecuteNonQuery()

        End If
      End If
      ' Only scheme visits set IpSlNo. When the credit row's CREDIT_LIMIT is above 0, CREDIT_GIVEN
      ' drops by the visit's net amount, e.g. 1200 less 450 gives 750. The result is rounded to
      ' HON_DECIMAL places capped at 3: HON_DECIMAL 2 rounds to 2, while 4 rounds to 3.
      If IpSlNo.Length > 0 Then
        Dim RoundOff As Integer
        Dim dtCreditLimit As New DataTable
        Dim visitDal As New ServiceEntryDAL
        dtCreditLimit = visitDal.CheckCreditLimit(IpSlNo.Trim)
        If Not IsNothing(dtCreditLimit) AndAlso dtCreditLimit.Rows.Count > 0 AndAlso dtCreditLimit.Rows(0).Item("CREDIT_LIMIT") > 0 Then
          RoundOff = Val(If(dtCreditLimit.Rows(0).Item("HON_DECIMAL") > 2, 3, dtCreditLimit.Rows(0).Item("HON_DECIMAL")))
          newCreditGiven = dtCreditLimit.Rows(0).Item("CREDIT_GIVEN") - NetAmount
          newCreditGiven = Convert.ToDouble(Decimal.Round(CDec(newCreditGiven), RoundOff))
          strSql = " UPDATE IPCREDITLIMIT SET CREDIT_GIVEN='" & newCreditGiven & "' WHERE IP_NO='" & SqlText(IpSlNo) & "' "
          oleDbCmd.CommandText = strSql
          UpdatedIp = oleDbCmd.ExecuteNonQuery()
          ' Zero updated rows throws, which sends control to the Catch before Commit, so the
          ' cancel flag and the audit row are not committed either.
          If UpdatedIp = 0 Then
            Throw New Exception("NO ROW UPDATED. " & strSql)
          End If
        End If
      End If
      oTrans.Commit()

      result = "True"
      Return result

    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      result = "False"
      Return result
    Finally
      oleDbCmd.Dispose()
      oleDbCon.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Saves edits to one visit in a single transaction. It flags the linked Disbillmast row when
  ''' discount, net or tax changed, and recomputes the tax split from VISIRATE. It then updates
  ''' PATVISIT, optionally calls DISC_CHECK with the old and new discount, and reworks the
  ''' admission's CREDIT_GIVEN. All reads of old values run before the PATVISIT update, so they see
  ''' the stored figures. Returns "True" after commit, or "False" after a logged error with nothing
  ''' committed.
  ''' </summary>
  Public Function EditPatientVisit(ByVal InPatVisitDto As InPatientVisitDto, Optional ByVal creditLmtPntNo As String = "") As String

    Dim oleDbCmd As New OleDbCommand
    Dim oleDbCon As New OleDbConnection
    Dim oTrans As OleDbTransaction
    Dim result As String
    Dim strSql As String = ""
    Dim appSetting As New AppSettings
    Dim UpdatedIp As Integer
    Dim OldDiscAmt As String = "0"
    Dim TotalIpCreditGiven As Double = 0
    Dim NewIpCreditGiven As Double = 0
    Dim tDiscAmt As Double = 0
    Dim dtIpCreditDtls As New DataTable
    Dim IpNo As String = ""
    Dim NetAmount As Double = 0
    Dim OldNetAmount As String
    Try
      oleDbCon.ConnectionString = appSetting.GetConnectionString
      oleDbCon.Open()
      oleDbCmd.Connection = oleDbCon
      oTrans = oleDbCon.BeginTransaction
      oleDbCmd.Transaction = oTrans

      ' The old discount is read only when InsurSlNo is empty. For insured visits OldDiscAmt stays
      ' "0", and that is what DISC_CHECK later receives.
      If InPatVisitDto.InsurSlNo = "" Then
        strSql = "SELECT NVL(VSN_DISAMT,0) As VSN_DISAMT FROM PATVISIT WHERE VS_SLNO = '" & SqlText(InPatVisitDto.VisitSlno) & "' AND NVL(VSC_CANCEL,'N') = 'N'"
        oleDbCmd.CommandText = strSql
        OldDiscAmt = oleDbCmd.ExecuteScalar
      End If


      IpNo = InPatVisitDto.InPatientNo
      ' The old net is found only for an active visit under RPC_SCHEME 'Y'. It becomes tDiscAmt,
      ' the amount taken back out of CREDIT_GIVEN before the new net is added.
      strSql = "SELECT (NVL(VSN_RATE,0)-NVL(VSN_DISAMT,0)) NETAMOUNT FROM PATVISIT WHERE VS_SLNO = '" & SqlText(InPatVisitDto.VisitSlno) & "' AND NVL(VSC_CANCEL,'N') = 'N' AND NVL(PATVISIT.RPC_SCHEME,'N')='Y' "
      oleDbCmd.CommandText = strSql
      OldNetAmount = oleDbCmd.ExecuteScalar
      tDiscAmt = tDiscAmt + OldNetAmount

      '----------- Disc Authority Changed then Insert Daily Billmast Flag 'Y' -----------------

      Dim dtbpat As New DataTable, SchemaId As String = "", DisAmt As String = "", NetAmt As String = "", TaxAmt As String = ""
      ' Reads the stored discount, net, tax and Dmc_Slno in one query. Dmc_Slno is the key of the
      ' Disbillmast row updated below, and an empty value skips that step.
      strSql = "Select Nvl(Vsn_Disamt,'0') Vsn_Disamt,(Nvl(Vsn_Rate,0)-Nvl(Vsn_Disamt,0)) Netamount,Nvl(Vsn_Tottax,0) Vsn_Tottax,Dmc_Slno From Patvisit "
      strSql &= "Where Vs_Slno = '" & SqlText(InPatVisitDto.VisitSlno) & "' "
      oleDbCmd.CommandText = strSql
      Using rdrpat As OleDbDataReader = oleDbCmd.ExecuteReader()
        dtbpat.Load(rdrpat)
      End Using
      If dtbpat.Rows.Count > 0 Then
        SchemaId = dtbpat.Rows(0).Item("Dmc_Slno").ToString
        DisAmt = dtbpat.Rows(0).Item("Vsn_Disamt").ToString
        NetAmt = dtbpat.Rows(0).Item("Netamount").ToString
        TaxAmt = dtbpat.Rows(0).Item("Vsn_Tottax").ToString
      End If
      If SchemaId <> "" Then
        ' Val compares numbers rather than text, so "20" and "20.00" count as equal. Any one
        ' change marks the row. Take a stored discount of 20, net of 480 and tax of 0: a new
        ' discount of 25 on a rate of 500 differs on discount and on net (475), so Dmc_Detmodified
        ' becomes 'Y' with the session user as editor.
        If (Val(InPatVisitDto.DiscountAmount) <> Val(DisAmt)) Or (Val(NetAmt) <> Val(InPatVisitDto.VisitRate) - Val(InPatVisitDto.DiscountAmount)) Or (Val(TaxAmt) <> Val(InPatVisitDto.TotTax)) Then
          strSql = "Update Disbillmast Set Dmc_Edituscode = '" & SqlText(HttpContext.Current.Session().Item("UserCode")) & "',Dmc_Detmodified = 'Y' Where Dmc_Slno = '" & SqlText(SchemaId) & "'"
          oleDbCmd.CommandText = strSql
          oleDbCmd.ExecuteNonQuery()
        End If
      End If

      '--Get visirate tax split --23 July 2019--0012759--
      Dim objphdc As New PharmacyStoreDAL
      Dim dtInvSettings As DataTable
      Dim HonDec As Integer
      ' HON_DECIMAL from the hospital's inventory settings sets the decimals for every split value
      ' below. An empty settings table makes Rows(0) throw, so the edit returns "False" without
      ' committing.
      dtInvSettings = objphdc.GetInventorySettingsForHospital()
      HonDec = dtInvSettings.Rows(0).Item("HON_DECIMAL")
      strSql = "SELECT NVL(VSN_TAXSPLITPER,0)VSN_TAXSPLITPER FROM VISIRATE " &
               "WHERE DO_CODE='" & SqlText(InPatVisitDto.DoctorCode) & "' AND VS_CODE='" & SqlText(InPatVisitDto.VisitCode) & "' " &
               " AND VSC_MHCODE='" & SqlText(System.Web.HttpContext.Current.Session().Item("hoCode")) & "' "
      oleDbCmd.CommandText = strSql
      ' IIf evaluates both of its arguments, so the scalar query runs twice. The value is then
      ' rounded to HonDec places through FormatNumber.
      InPatVisitDto.TaxSplitPer = IIf(IsDBNull(oleDbCmd.ExecuteScalar), 0, oleDbCmd.ExecuteScalar)
      InPatVisitDto.TaxSplitPer = FormatNumber(InPatVisitDto.TaxSplitPer, HonDec)

      Dim tSplit1 As Double = 0, tSplit2 As Double = 0, tSplit1ch As Double = 0, tSplit2ch As Double = 0, tSplit1cr As Double = 0, tSplit2cr As Double = 0

      ' The split runs only in GST mode with a positive split percentage; otherwise all six split
      ' columns are written as 0. The second part of each pair is the remainder, so the pair adds
      ' back to the total. With a split of 40 and TotTax 10.05 at 2 decimals, split 1 is 4.02 and
      ' split 2 is 6.03. The CH and CR totals are split the same way.
      If InPatVisitDto.GSTMode = "Y" And InPatVisitDto.TaxSplitPer > 0 Then
        tSplit1 = FormatNumber((InPatVisitDto.TaxSplitPer * InPatVisitDto.TotTax) / 100, HonDec)
        tSplit2 = FormatNumber((InPatVisitDto.TotTax - tSplit1), HonDec)
        tSplit1ch = FormatNumber((InPatVisitDto.TaxSplitPer * InPatVisitDto.TotTaxCh) / 100, HonDec)
        tSplit2ch = FormatNumber((InPatVisitDto.TotTaxCh - tSplit1ch), HonDec)
        tSplit1cr = FormatNumber((InPatVisitDto.TaxSplitPer * InPatVisitDto.TotTaxCr) / 100, HonDec)
        tSplit2cr = FormatNumber((InPatVisitDto.TotTaxCr - tSplit1cr), HonDec)
        ' This must follow the split lines, which use the VISIRATE percentage. It then turns that
        ' percentage into a share of the tax rate: TaxPer 18 with a split of 50 becomes 9, and
        ' that is the value stored in VSN_TAXSPLITPER.
        InPatVisitDto.TaxSplitPer = FormatNumber((InPatVisitDto.TaxPer * InPatVisitDto.TaxSplitPer) / 100, HonDec)   '--19 July 2019--0012759--
      End If

      '--Get visirate tax split--End--

      strSql = "UPDATE PATVISIT"
      ' Text values are spliced in through SqlText, while the ten numeric rate, discount, co-pay
      ' and tax values use '?' placeholders. OleDb binds those by position, so the AddWithValue
      ' calls below must stay in the same order as the placeholders in this text.
      strSql &= " SET VS_CODE ='" & SqlText(InPatVisitDto.VisitCode) & "',"
      strSql &= " VSN_RATE= ?, "
      strSql &= " VSN_DISPER = ?,"
      strSql &= " VSN_DISAMT = ?, "
      strSql &= " VSN_COPAYMENTPER = ?, "
      strSql &= " VSN_COPAYMENT = ?,"
      strSql &= " PT_NO = '" & SqlText(InPatVisitDto.PatientCode) & "', "
      strSql &= " VSC_CONSULT = '" & SqlText(InPatVisitDto.VisitConsult) & "', "
      strSql &= " OU_CODE = '" & SqlText(InPatVisitDto.OutletCode) & "', "
      strSql &= " RPC_SCHEME = '" & SqlText(InPatVisitDto.RpcSchem) & "', "
      strSql &= " INS_SLNO = '" & SqlText(InPatVisitDto.InsurSlNo) & "', "
      strSql &= " DA_CODE = '" & SqlText(InPatVisitDto.Da_Code) & "',"
      strSql &= " DC_CODE = '" & SqlText(InPatVisitDto.DC_Code) & "',"
      strSql &= " DO_CODE = '" & SqlText(InPatVisitDto.DoctorCode) & "',"
      strSql &= " VSN_HOSRATE = '" & SqlText(InPatVisitDto.VSN_HOSRATE) & "',"
      ' The date is sent on a 12-hour clock with an AM/PM marker from the invariant culture,
      ' matching the hh12 and am parts of the TO_DATE mask. A visit at 14:30 is sent as 02:30:00
      ' PM.
      strSql &= " VSD_DATE= to_date('" & InPatVisitDto.VisitDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "',' dd/MM/yyyy hh12:mi:ss am'),"
      strSql &= " SVC_PACKAGE = '" & SqlText(InPatVisitDto.SVC_PACKAGE) & "', "
      If InPatVisitDto.VSC_PKCODE <> "" Then
        strSql &= " VSC_PKCODE = '" & SqlText(InPatVisitDto.VSC_PKCODE) & "', "
      Else
        ' Oracle stores an empty string as NULL, so this clears the column rather than storing
        ' blank text.
        strSql &= " VSC_PKCODE = '',"  'to remove package code
      End If
      strSql &= " VSC_TAXCODE = '" & SqlText(InPatVisitDto.TaxCode) & "',"
      strSql &= " VSN_TAXPER = ?,"
      strSql &= " VSN_TOTTAX = ?,"
      strSql &= " VSN_TOTTAXCH = ?,"
      strSql &= " VSN_TOTTAXCR = ?,"
      strSql &= " VSC_TAXONNET = '" & SqlText(InPatVisitDto.TaxOnNet) & "',"
      strSql &= " VSN_TAXSPLITPER = ?, "
      strSql &= " VSN_TAXSPLIT1 = " & tSplit1 & ", "
      strSql &= " VSN_TAXSPLIT2 = " & tSplit2 & ", "
      strSql &= " VSN_TAXSPLIT1CH = " & tSplit1ch & ", "
      strSql &= " VSN_TAXSPLIT2CH = " & tSplit2ch & ", "
      strSql &= " VSN_TAXSPLIT1CR = " & tSplit1cr & ", "
      strSql &= " VSN_TAXSPLIT2CR = " & tSplit2cr & " "
      strSql &= " WHERE VS_SLNO = '" & SqlText(InPatVisitDto.VisitSlno) & "'"


      ' The new net, rate minus discount, is counted for the credit only when RpcSchem is "Y"; a
      ' rate of 500 with discount 25 adds 475. A Nothing flag skips this, and NetAmount stays 0.
      If Not IsNothing(InPatVisitDto.RpcSchem) Then
        If IsDBNull(InPatVisitDto.RpcSchem) Then
          InPatVisitDto.RpcSchem = "N"
        End If
        If InPatVisitDto.RpcSchem = "Y" Then
          NetAmount = NetAmount + (InPatVisitDto.VisitRate - InPatVisitDto.DiscountAmount)
        End If
      End If

      oleDbCmd.CommandText = strSql
      ' The binding order is rate, discount percent, discount amount, co-pay percent, co-pay
      ' amount, tax percent, total tax, CH total, CR total and split percent, matching the
      ' placeholders top to bottom. DbValue sends Nothing as NULL.
      oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.VisitRate))
      oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.DiscountPerecnt))
      oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.DiscountAmount))
      oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.CoPayPersent))
      oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.CoPayAmount))
      oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.TaxPer))
      oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.TotTax))
      oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.TotTaxCh))
      oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.TotTaxCr))
      oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.TaxSplitPer))
      oleDbCmd.ExecuteNonQuery()
      ' Clearing the parameters keeps these ten values from binding to the next command, which has
      ' a single placeholder of its own.
      oleDbCmd.Parameters.Clear()
      If creditLmtPntNo <> "" Then
        strSql = " declare"
        strSql &= "  result number;"
        strSql &= "  begin"
        ' DISC_CHECK receives the old discount as a literal and the new discount as the one bound
        ' parameter, along with today's date.
        strSql &= "  result := DISC_CHECK('" & SqlText(creditLmtPntNo) & "'," & CDec(OldDiscAmt).ToString(System.Globalization.CultureInfo.InvariantCulture) & ",?,to_date('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'));"
        strSql &= "  end;"
        oleDbCmd.CommandText = strSql
        oleDbCmd.Parameters.AddWithValue("?", DbValue(InPatVisitDto.DiscountAmount))
        UpdatedIp = oleDbCmd.ExecuteNonQuery()
        oleDbCmd.Parameters.Clear()
      End If
      ' IpNo comes straight from the DTO, so this step runs for any visit that carries an
      ' admission number. The new CREDIT_GIVEN is the current value minus the old scheme net plus
      ' the new scheme net, e.g. 1200 − 480 + 475 = 1195. It is rounded to HON_DECIMAL places
      ' capped at 3.
      If IpNo.Length > 0 Then
        Dim RoundOff As Integer
        Dim visitDal As New ServiceEntryDAL

        dtIpCreditDtls = visitDal.CheckCreditLimit(IpNo.Trim)
        If Not IsNothing(dtIpCreditDtls) AndAlso dtIpCreditDtls.Rows.Count > 0 Then
          If dtIpCreditDtls.Rows(0).Item("CREDIT_LIMIT") > 0 Then
            RoundOff = Val(If(dtIpCreditDtls.Rows(0).Item("HON_DECIMAL") > 2, 3, dtIpCreditDtls.Rows(0).Item("HON_DECIMAL")))
            NewIpCreditGiven = ((dtIpCreditDtls.Rows(0).Item("CREDIT_GIVEN") - (tDiscAmt)) + NetAmount)
            NewIpCreditGiven = Convert.ToDouble(Decimal.Round(CDec(NewIpCreditGiven), RoundOff))
            strSql = " UPDATE IPCREDITLIMIT SET CREDIT_GIVEN='" & NewIpCreditGiven & "' WHERE IP_NO='" & SqlText(IpNo) & "' "
            oleDbCmd.CommandText = strSql
            UpdatedIp = oleDbCmd.ExecuteNonQuery()
            ' As in the cancel path, zero updated rows throws before Commit, so no part of the
            ' edit is committed.
            If UpdatedIp = 0 Then
              Throw New Exception("NO ROW UPDATED. " & strSql)
            End If
          End If
        End If
      End If
      oTrans.Commit()


      result = "True"
      Return result

    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      result = "False"
      Return result
    Finally
      oleDbCmd.Dispose()
      oleDbCon.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Returns a patient's ACTFEEDETAILS rows other than the given visit serial. A &lt;&gt;
  ''' comparison is never true for a null VSC_SLNO, so rows without a serial are left out too.
  ''' </summary>
  Public Function ActFeeDetails(ByVal PatientNo As String, ByVal VisitSlNo As String) As DataTable
    Dim sqlCon As OleDbConnection
    Dim cmd As New OleDbCommand
    sqlCon = New OleDbConnection
    Dim SQLSelect As String = ""
    Dim ResultDt As New DataTable
    Dim appSetting As New AppSettings
    Try

      sqlCon.ConnectionString = appSetting.GetConnectionString
      sqlCon.Open()
      cmd.Connection = sqlCon

      SQLSelect = "SELECT"
      SQLSelect &= " ActFeeDetails.PT_NO, "
      SQLSelect &= " ACTFEEDETAILS.DO_CODE,"
      SQLSelect &= " ACTFEEDETAILS.VSC_SLNO,"
      SQLSelect &= " ACTFEEDETAILS.VSD_DATE,"
      SQLSelect &= " ACTFEEDETAILS.ATN_VISITS,"
      SQLSelect &= " ACTFEEDETAILS.ATC_ENT"
      SQLSelect &= " FROM ACTFEEDETAILS"
      SQLSelect &= " WHERE ACTFEEDETAILS.PT_NO = '" & SqlText(PatientNo)
      SQLSelect &= "'" & " AND vsc_slno <> '" & SqlText(VisitSlNo) & "'"

      cmd.CommandText = SQLSelect

      Using rdr As OleDbDataReader = cmd.ExecuteReader()
        ResultDt.Load(rdr)
      End Using

      Return ResultDt

    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      sqlCon.Dispose()

    End Try

  End Function

  ''' <summary>
  ''' Returns the result of the database function CHK_CON_TYPE for the patient, the doctor, the
  ''' given contype and the session hospital code. After a logged error it returns Nothing.
  ''' </summary>
  Public Function GetConType(ByVal patientNo As String, ByVal docode As String, ByVal contype As String) As String
    Dim oleDbCmd As New OleDbCommand
    Dim oleDbCon As New OleDbConnection
    Dim appSetting As New AppSettings
    Dim Result As String

    Try
      oleDbCon.ConnectionString = appSetting.GetConnectionString
      oleDbCon.Open()
      oleDbCmd.Connection = oleDbCon
      Dim strSql = "select CHK_CON_TYPE(" & "'" & SqlText(patientNo) & "'" & " ," & "'" & SqlText(docode) & "'" & "," & "'" & SqlText(contype) & "'" & ",'" & SqlText(HttpContext.Current.Session().Item("HoCode")) & "') from dual"
      oleDbCmd.CommandText = strSql
      Result = oleDbCmd.ExecuteScalar
      Return Result
    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      oleDbCmd.Dispose()
      oleDbCon.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' find_visit_rate is wrapped in NVL(...,0), so a missing rate comes back as "0". A logged
  ''' failure returns "", which lets callers tell the two apart.
  ''' </summary>
  Public Function FindVisitRateSp(ByVal VsCode As String, ByVal DoCode As String) As String
    Dim oleDbCmd As New OleDbCommand
    Dim oleDbCon As New OleDbConnection
    Dim appSetting As New AppSettings
    Dim Result As String

    Try
      oleDbCon.ConnectionString = appSetting.GetConnectionString
      oleDbCon.Open()
      oleDbCmd.Connection = oleDbCon
      Dim strSql = "select nvl(find_visit_rate(" & "'" & SqlText(VsCode) & "'" & "," & "'" & SqlText(DoCode) & "'" & ",'" & SqlText(HttpContext.Current.Session().Item("Hocode")) & "'),0) from dual"
      oleDbCmd.CommandText = strSql
      Result = oleDbCmd.ExecuteScalar
      Return Result
    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return ""
    Finally
      oleDbCmd.Dispose()
      oleDbCon.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Looks up scheme-specific visit fees for a doctor and scheme in the session hospital, and tags
  ''' each row with SchemeVisitFee 'Y'. With a visit type, rows for that type are tried first; if
  ''' none exist, the query is repeated without the visit-type filter, returning that doctor's
  ''' scheme fees for any type. No return type is declared, so the result is typed Object and holds
  ''' a DataTable or Nothing.
  ''' </summary>
  Public Function DocVisitChargeByScheme(ByVal DoCode As String, ByVal ScCode As String, Optional ByVal VsCode As String = "")
    Dim sqlCon As OleDbConnection
    Dim cmd As New OleDbCommand
    sqlCon = New OleDbConnection
    Dim SQLSelect As String = ""
    Dim ResultDt As New DataTable
    Dim appSetting As New AppSettings
    Try

      sqlCon.ConnectionString = appSetting.GetConnectionString
      sqlCon.Open()
      cmd.Connection = sqlCon

      SQLSelect = "SELECT"
      SQLSelect &= " 'Y' SchemeVisitFee, "
      SQLSelect &= " do_code DocCode, "
      SQLSelect &= " VISITFEE FstVisitFee,"
      SQLSelect &= "VSN_FIRSTDISCOUNTPER FstDiscountPercent,"
      SQLSelect &= " secoundvisitfee as SecVisitFee,"
      SQLSelect &= " VSN_SECDISCOUNTPER SecDiscountPercent,"
      SQLSelect &= " VSN_FIRSTCOPAYPER FstCopayPercent,"
      SQLSelect &= " VSN_SECCOPAYPER SecCopayPercent"
      SQLSelect &= " FROM schemedocvisitfeemanual"
      SQLSelect &= " WHERE do_code = '" & SqlText(DoCode) & "'"
      SQLSelect &= " AND sc_code = '" & SqlText(ScCode) & "'"
      If VsCode <> "" Then
        SQLSelect &= " AND Vs_code = '" & SqlText(VsCode) & "'"
      End If
      ' HoCode.ToString() throws when the session has no hospital code, which ends in the Catch
      ' with a Nothing result. SqlText, by contrast, would have turned a missing value into "".
      SQLSelect &= " AND MH_CODE = '" & SqlText(HttpContext.Current.Session().Item("HoCode").ToString()) & "' "

      cmd.CommandText = SQLSelect

      Using rdr As OleDbDataReader = cmd.ExecuteReader()
        ResultDt.Load(rdr)
      End Using

      ' The fallback loads into the same ResultDt, which is empty at this point, so no rows from
      ' the two queries are mixed.
      If VsCode <> "" And ResultDt.Rows.Count = 0 Then
        SQLSelect = "SELECT"
        SQLSelect &= " 'Y' SchemeVisitFee, "
        SQLSelect &= " do_code DocCode, "
        SQLSelect &= " VISITFEE FstVisitFee,"
        SQLSelect &= "VSN_FIRSTDISCOUNTPER FstDiscountPercent,"
        SQLSelect &= " secoundvisitfee as SecVisitFee,"
        SQLSelect &= " VSN_SECDISCOUNTPER SecDiscountPercent,"
        SQLSelect &= " VSN_FIRSTCOPAYPER FstCopayPercent,"
        SQLSelect &= " VSN_SECCOPAYPER SecCopayPercent"
        SQLSelect &= " FROM schemedocvisitfeemanual"
        SQLSelect &= " WHERE do_code = '" & SqlText(DoCode) & "'"
        SQLSelect &= " AND sc_code = '" & SqlText(ScCode) & "'"
        SQLSelect &= " AND MH_CODE = '" & SqlText(HttpContext.Current.Session().Item("HoCode").ToString()) & "' "

        cmd.CommandText = SQLSelect

        Using rdr As OleDbDataReader = cmd.ExecuteReader()
          ResultDt.Load(rdr)
        End Using
      End If
      Return ResultDt

    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      sqlCon.Dispose()

    End Try

  End Function

  ''' <summary>
  ''' Returns the patient's ACTFEEDETAILS rows for this doctor in the session hospital, limited to
  ''' rows that carry a visit serial. An empty table means none are recorded.
  ''' </summary>
  Public Function CheckActFeeData(ByVal pt_no As String, ByVal doCode As String) As DataTable
    Dim sqlCon As OleDbConnection
    Dim cmd As New OleDbCommand
    sqlCon = New OleDbConnection
    Dim SQLSelect As String = ""
    Dim ResultDt As New DataTable
    Dim appSetting As New AppSettings
    Try
      sqlCon.ConnectionString = appSetting.GetConnectionString
      sqlCon.Open()
      cmd.Connection = sqlCon


      SQLSelect = "  SELECT  PT_NO,DO_CODE,VSC_SLNO, VSD_DATE, ATN_VISITS , ATC_ENT,VSC_MHCODE "
      SQLSelect &= " FROM ACTFEEDETAILS "
      SQLSelect &= " WHERE ( ACTFEEDETAILS.PT_NO = '" & SqlText(pt_no) & "' ) and vsc_slno is not null "
      SQLSelect &= " and VSC_MHCODE ='" & SqlText(HttpContext.Current.Session().Item("hocode")) & "' and DO_CODE='" & SqlText(doCode) & "' "
      cmd.CommandText = SQLSelect

      Using rdr As OleDbDataReader = cmd.ExecuteReader()
        ResultDt.Load(rdr)
      End Using
      Return ResultDt


    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      sqlCon.Dispose()

    End Try

  End Function

  ''' <summary>
  ''' Finds non-cancelled visits of the admission with the same doctor and visit type on one day, so
  ''' a non-empty table marks a repeat entry. VsdDate must be text in dd/MM/yyyy form to match the
  ''' TO_DATE mask, e.g. 05/03/&lt;year&gt;. When it is empty, the server's current date is used.
  ''' </summary>
  Public Function CheckDuplicateEntry(ByVal ip_no As String, ByVal doCode As String, ByVal VSCODE As String, Optional ByVal VsdDate As String = "") As DataTable
    Dim sqlCon As OleDbConnection
    Dim cmd As New OleDbCommand
    sqlCon = New OleDbConnection
    Dim SQLSelect As String = ""
    Dim ResultDt As New DataTable
    Dim appSetting As New AppSettings
    Try

      sqlCon.ConnectionString = appSetting.GetConnectionString
      sqlCon.Open()
      cmd.Connection = sqlCon

      SQLSelect += "SELECT patvisit.VS_SLNO, "
      SQLSelect += "  patvisit.IP_NO, "
      SQLSelect += "  patvisit.VSD_DATE, "
      SQLSelect += "  patvisit.VS_CODE, "
      SQLSelect += "  patvisit.DO_CODE, "
      SQLSelect += "  patvisit.VSN_RATE "
      SQLSelect += " FROM patvisit, "
      SQLSelect += "  VISITYPE "
      SQLSelect += " WHERE patvisit.VS_CODE         = VISITYPE.VS_CODE "
      SQLSelect += " AND patvisit.IP_NO           = '" & SqlText(ip_no) & "' "
      SQLSelect += " AND patvisit.VS_CODE         = '" & SqlText(VSCODE) & "' "
      SQLSelect += " AND  DO_CODE                = '" & SqlText(doCode) & "' "
      If VsdDate <> "" Then
        SQLSelect += " AND PATVISIT.VSD_DATE BETWEEN TO_DATE ('" & SqlText(VsdDate) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
        SQLSelect += " AND TO_DATE ('" & SqlText(VsdDate) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
      Else
        SQLSelect += " AND PATVISIT.VSD_DATE BETWEEN TO_DATE ('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
        SQLSelect += " AND TO_DATE ('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
      End If
      ' Here only a null VSC_CANCEL counts as active, while PatientVisitedCount treats any value
      ' other than 'C' as active.
      SQLSelect += " AND PATVISIT.VSC_CANCEL IS NULL"
      cmd.CommandText = SQLSelect

      Using rdr As OleDbDataReader = cmd.ExecuteReader()
        ResultDt.Load(rdr)
      End Using

      Return ResultDt

    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      sqlCon.Dispose()

    End Try

  End Function

  ''' <summary>
  ''' Returns the tax code and description, the TAX row's TXN_SALPER, and the split percentage set
  ''' on VISIRATE for a doctor and visit type in the session hospital. TAX is an inner join, so a
  ''' rate row without a matching tax code yields an empty table.
  ''' </summary>
  Public Function GetTaxDetailsForDoctor(ByVal _DoCode As String, ByVal _VsCode As String) As DataTable
    Dim sqlCon As OleDbConnection
    Dim cmd As New OleDbCommand
    sqlCon = New OleDbConnection
    Dim SQLSelect As String = ""
    Dim ResultDt As New DataTable
    Dim appSetting As New AppSettings
    Try

      sqlCon.ConnectionString = appSetting.GetConnectionString
      sqlCon.Open()
      cmd.Connection = sqlCon

      SQLSelect = "SELECT V.VSC_TAXCODE,T.TXC_DESC,T.TXN_SALPER,NVL(V.VSN_TAXSPLITPER,0)VSN_TAXSPLITPER  "
      SQLSelect &= " FROM VISIRATE V, TAX T  "
      SQLSelect &= " WHERE T.TX_CODE=V.VSC_TAXCODE AND V.DO_CODE='" & SqlText(_DoCode) & "' AND V.VS_CODE='" & SqlText(_VsCode) & "' AND V.VSC_MHCODE='" & SqlText(System.Web.HttpContext.Current.Session().Item("hoCode")) & "'"

      cmd.CommandText = SQLSelect

      Using rdr As OleDbDataReader = cmd.ExecuteReader()
        ResultDt.Load(rdr)
      End Using

      Return ResultDt

    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      cmd.Dispose()
      sqlCon.Dispose()

    End Try

  End Function

  ''' <summary>
  ''' Summarises the admission's non-cancelled visits per doctor and visit type: visit count, gross
  ''' rate, total discount and net. mhCode is passed in rather than read from the session. SUM skips
  ''' nulls, so three visits of 500 with discounts 50, null and 0 give count 3, gross 1500, discount
  ''' 50 and net 1450. If every discount in a group is null, Discount and Net come back null.
  ''' </summary>
  Public Function GetDailyVisitEntrySummary(ByVal ipNo As String, ByVal mhCode As String) As DataTable
    Dim oleDbCmd As New OleDbCommand
    Dim oleDbCon As New OleDbConnection
    Dim result As String
    Dim dt As DataTable
    Dim strSql As String = ""
    Dim validDocc As String = ""
    Dim appSetting As New AppSettings
    Dim ResultDt As New DataTable

    Try
      oleDbCon.ConnectionString = appSetting.GetConnectionString
      oleDbCon.Open()
      oleDbCmd.Connection = oleDbCon

      strSql = "select  count(DOCTOR.DO_CODE) datacount,IPADMISS.PT_NO ,IPADMISS.PTC_PTNAME ,DOCTOR.DO_CODE,DOCTOR.DOC_NAME, "
      strSql &= " VISITYPE.VSC_DESC,VISITYPE.VS_CODE,sum(PATVISIT.VSN_RATE) Gross,sum(PATVISIT.VSN_DISAMT) Discount, "
      strSql &= " sum(PATVISIT.VSN_RATE)  - sum(PATVISIT.VSN_DISAMT) Net from PATVISIT,IPADMISS,DOCTOR,VISITYPE "
      ' The IPADMISS join supplies the patient number and name, so a visit whose admission row is
      ' missing drops out of the summary.
      strSql &= " where  IPADMISS.IP_NO = PATVISIT.IP_NO AND PATVISIT.DO_CODE = DOCTOR.DO_CODE " _
                                                  & " and PATVISIT.IP_NO= '" & SqlText(ipNo) & "' and PATVISIT.IVC_MHCODE = '" & SqlText(mhCode) & "' "
      strSql &= " and NVL(PATVISIT.VSC_CANCEL,'N') ='N' AND PATVISIT.VS_CODE=VISITYPE.VS_CODE "
      strSql &= " GROUP by IPADMISS.PT_NO ,IPADMISS.PTC_PTNAME ,DOCTOR.DO_CODE, "
      strSql &= " DOCTOR.DOC_NAME,VISITYPE.VSC_DESC,VISITYPE.VS_CODE"
      strSql &= " Order by VISITYPE.VSC_DESC,DOCTOR.DOC_NAME "

      oleDbCmd.CommandText = strSql
      Using rdr As OleDbDataReader = oleDbCmd.ExecuteReader()
        ResultDt.Load(rdr)
      End Using

      Return ResultDt

    Catch ex As Exception
      appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      oleDbCmd.Dispose()
      oleDbCon.Dispose()
    End Try

  End Function
#End Region


#Region "validation"

  ''' <summary>
  ''' Prepares a value for a single-quoted SQL literal. Nothing and DBNull become "", and each
  ''' single quote is doubled, so a'b becomes a''b. It accepts any object and converts it with
  ''' ToString, which is how session items and DataRow values are passed in.
  ''' </summary>
  Private Function SqlText(ByVal value As Object) As String
    If value Is Nothing OrElse IsDBNull(value) Then
      Return ""
    End If
    Return value.ToString().Replace("'", "''")
  End Function

  ''' <summary>
  ''' Maps Nothing to DBNull.Value so the OleDb parameter sends SQL NULL. Every other value,
  ''' including a boxed numeric 0 or an empty string, is bound as it is.
  ''' </summary>
  Private Function DbValue(ByVal value As Object) As Object
    If value Is Nothing Then
      Return DBNull.Value
    End If
    Return value
  End Function

#End Region

End Class
#End Region
