' Data access helpers on SettingsDAL, each of which opens its own OleDb connection from
' AppSettings and disposes its command and connection in Finally. Values are bound as positional
' "?" parameters, added in the order their placeholders appear. The read methods return procedure
' rates with scheme prices, active bill counters, APACHE II lab settings, required fields, a
' user's menu right and form-use records, while the write methods save APACHE II settings and add
' or remove form-use rows. Hospital scope comes from the session value HoCode, several methods
' first load the shared sClinicalUser, which prefixes the APACHE II table name, and errors are
' logged and returned as Nothing or False, never rethrown.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class SettingsDAL


    ''' <summary>
    ''' This method used to get the procedure rate from OP
    ''' </summary>
    ''' <param name="sFilter"></param>
    ''' <param name="_incon"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPRrocedureRateOPForFD(Optional ByVal sFilter As String = "", Optional ByVal _incon As String = "") As DataTable  'Tracker ID-36869
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim dbConn As New OleDb.OleDbConnection
        Dim dtTable As DataTable
        cmd = New OleDb.OleDbCommand
        dtTable = New DataTable
        Dim sSQLStr As String = ""
        Try
            dbConn.ConnectionString = objAppSettings.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn
            ' Lists active procedures in active categories with their rate from VW_PRODESCRIPTION,
            ' an outpatient scheme rate and the patient type linked to the scheme; the (+) marks
            ' are Oracle outer joins on SCHEMEOP and PATTYPE.
            sSQLStr = "SELECT PRODESCRIPTION.PD_CODE, "
            sSQLStr += "  Initcap(PRODESCRIPTION.PDC_DESC)PDC_DESC, "
            sSQLStr += "  Initcap(PROCATEGORY.PCC_DESC)PCC_DESC, "
            sSQLStr += "  PRODESCRIPTION.PDN_AMOUNT, "
            sSQLStr += "  NVL(VW_PRODESCRIPTION.PDN_RATE,0)PDN_RATE, "
            ' With sc_status 'Y' the scheme rate is reduced by its discount percent: scn_oprate
            ' 500 and SCN_DISCOUNTPER 10 give 500 - 50 = 450. Otherwise the plain rate is used,
            ' and a missing rate or percent reads as 0.
            sSQLStr += "  CASE "
            sSQLStr += "    WHEN schemeOP.sc_status='Y' "
            sSQLStr += "    THEN NVL(schemeOP.scn_oprate,0)-(NVL(schemeOP.scn_oprate,0)*NVL(schemeOP.SCN_DISCOUNTPER,0)/100) "
            sSQLStr += "    ELSE NVL(schemeOP.scn_oprate,0) "
            sSQLStr += "  END AS SCHEMERATE, "
            sSQLStr += "  PATTYPE.PT_CODE, "
            sSQLStr += "  Initcap(PATTYPE.PTC_DESC)PTC_DESC "
            sSQLStr += "FROM PROCATEGORY, "
            sSQLStr += "  PRODESCRIPTION, "
            sSQLStr += "  progroup, "
            sSQLStr += "  VW_PRODESCRIPTION, "
            sSQLStr += "  PATTYPE, "
            sSQLStr += "  SCHEMEOP "
            sSQLStr += "WHERE PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
            sSQLStr += "AND PROCATEGORY.PC_CODE      = PROGROUP.PC_CODE "
            sSQLStr += "AND PRODESCRIPTION.PD_CODE   = SCHEMEOP.PD_CODE(+) "
            sSQLStr += "AND SCHEMEOP.SC_CODE         = PATTYPE.PTC_SCCODE(+) "
            sSQLStr += "AND PRODESCRIPTION.PDC_STATUS='Y' "
            sSQLStr += "AND PROCATEGORY.PCC_STATUS   ='Y' "
            sSQLStr += "AND VW_PRODESCRIPTION.PD_CODE=PRODESCRIPTION.PD_CODE "
            sSQLStr += "AND vw_prodescription.mh_code=? "
            ' Both placeholders take the same session hospital code, once for the rate view and
            ' once for the scheme rows.
            cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            sSQLStr += "AND SchemeOP.scc_mhcode=? "
            cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            ' sFilter is pasted in as SQL text right after the hospital conditions, so it must
            ' start with its own AND; the whole text is upper-cased, literals included.
            If sFilter.Trim().Length > 0 Then
                sSQLStr += sFilter.ToUpper()
            End If
            If _incon.Trim().Length > 0 Then
                ' _incon is expected as a comma-ended list: "'A','B'," becomes "'A','B'" inside
                ' the IN clause. A value with no comma makes Remove throw, which the Catch turns
                ' into Nothing.
                _incon = _incon.Remove(_incon.LastIndexOf(","))
                sSQLStr = sSQLStr & " AND  PROCATEGORY.PCC_TYPE IN(" & _incon & " )"
            End If
            ' ORDER BY is appended after every optional condition, so new filters must be added
            ' above this line.
            sSQLStr += " ORDER BY PRODESCRIPTION.PDC_DESC"
            cmd.CommandText = sSQLStr
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTable.Load(reader)
            End Using
            dbConn.Close()
            Return dtTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing on failure, which callers can tell apart from an empty table when no
            ' procedure matches.
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Function used to get bill counter
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBillCounter(Optional ByVal sCounterCode As String = "", Optional ByVal sCounterName As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim dbConn As New OleDb.OleDbConnection
        Dim dtTable As DataTable
        cmd = New OleDb.OleDbCommand
        dtTable = New DataTable
        Dim sSQLStr As String = ""
        Try
            dbConn.ConnectionString = objAppSettings.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            ' Only active counters of the session hospital are read; NVL makes a null BCC_STATUS
            ' count as inactive.
            sSQLStr = " SELECT BC_CODE, BCC_DESC, BCC_ALIAS, OU_CODE, LBC_COUNTER  "
            sSQLStr = sSQLStr & "FROM BILLCOUNTER "
            sSQLStr = sSQLStr & "where NVL(BCC_STATUS,'N')='Y' "
            sSQLStr = sSQLStr & " And MH_CODE =? "
            cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            If sCounterCode.Trim().Length > 0 Then
                sSQLStr = sSQLStr & " And BC_CODE = ? "
                ' The code is trimmed and upper-cased for an exact match.
                cmd.Parameters.AddWithValue("?", sCounterCode.Trim().ToUpper)
            End If
            If sCounterName.Trim().Length > 0 Then
                ' A contains match built with Oracle's || around the bound name. The name is
                ' upper-cased but not trimmed, so the stored description must hold the upper-cased
                ' text, spaces included.
                sSQLStr = sSQLStr & " And BCC_DESC like '%' || ? || '%'"
                cmd.Parameters.AddWithValue("?", sCounterName.ToUpper)
            End If
            ' Results are sorted by description whichever filters were applied.
            sSQLStr = sSQLStr & "ORDER BY BCC_DESC ASC"
            cmd.CommandText = sSQLStr
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTable.Load(reader)
            End Using
            dbConn.Close()
            Return dtTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Inserts an APACHE II settings row when ApacheAsnSlno is null or empty, and otherwise updates
    ''' the row with that serial. Each of the seven lab fields holds a procedure code, as
    ''' GetApacheSettings joins them to PRODESCRIPTION.PD_CODE, and Nothing is saved as an empty
    ''' string. Returns True once the statement runs, or False after logging an error.
    ''' </summary>
    Public Function SaveApacheSettings(ByVal _DocSettingDto As DoctorSettingsDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim dbConn As New OleDb.OleDbConnection
        cmd = New OleDb.OleDbCommand
        Dim sSQLStr As String = ""
        Dim scntrlsno As String = ""
        Try
            ' The schema prefix must be loaded before the SQL is built, because it is pasted into
            ' the table name rather than bound.
            sClinicalUser = objAppSettings.GetClinicalUser()
            dbConn.ConnectionString = objAppSettings.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn
            ''if updateval is not found then insert else update record in sql ip
            If String.IsNullOrEmpty(_DocSettingDto.ApacheAsnSlno) Then
                ' The next serial is the current maximum plus 1, so an empty table starts at 1.
                sSQLStr = " select nvl(max(ASN_SLNO),0)+1 from " & sClinicalUser & "APACHEII_SETTINGS "
                cmd.CommandText = sSQLStr
                ' The new serial is written into the DTO, and the insert below binds it from there
                ' as ASN_SLNO.
                _DocSettingDto.ApacheAsnSlno = cmd.ExecuteScalar()


                sSQLStr = "INSERT INTO " & sClinicalUser & "APACHEII_SETTINGS (ASN_SLNO, "
                sSQLStr = sSQLStr & "                                           ASC_APH, "
                sSQLStr = sSQLStr & "                                           ASC_SERUMSODIUM, "
                sSQLStr = sSQLStr & "                                           ASC_SERUMPOTASSIUM, "
                sSQLStr = sSQLStr & "                                           ASC_HT, "
                sSQLStr = sSQLStr & "                                           ASC_SCREATWITHACUTE, "
                sSQLStr = sSQLStr & "                                           ASC_SCREATWITHOUTACUTE, "
                sSQLStr = sSQLStr & "                                           ASC_WBC) "
                sSQLStr = sSQLStr & "     VALUES (?, "
                ' Each AddWithValue follows its placeholder, so the eight values keep the column
                ' order listed above.
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.ApacheAsnSlno, ""))
                sSQLStr = sSQLStr & "             ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.ArterialpH, ""))
                sSQLStr = sSQLStr & "             ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.SerumSodium, ""))
                sSQLStr = sSQLStr & "             ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.SerumPotassium, ""))
                sSQLStr = sSQLStr & "             ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.Haematocrit, ""))
                sSQLStr = sSQLStr & "             ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.SerumCreatinineWith, ""))
                sSQLStr = sSQLStr & "             ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.SerumCreatinineWithOut, ""))
                sSQLStr = sSQLStr & "             ?) "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.WBC, ""))
            Else
                sSQLStr = "    UPDATE " & sClinicalUser & "APACHEII_SETTINGS "
                sSQLStr = sSQLStr & "   SET ASC_APH = ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.ArterialpH, ""))
                sSQLStr = sSQLStr & "       ASC_SERUMSODIUM = ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.SerumSodium, ""))
                sSQLStr = sSQLStr & "       ASC_SERUMPOTASSIUM = ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.SerumPotassium, ""))
                sSQLStr = sSQLStr & "       ASC_HT = ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.Haematocrit, ""))
                sSQLStr = sSQLStr & "       ASC_SCREATWITHACUTE = ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.SerumCreatinineWith, ""))
                sSQLStr = sSQLStr & "       ASC_SCREATWITHOUTACUTE = ?, "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.SerumCreatinineWithOut, ""))
                sSQLStr = sSQLStr & "       ASC_WBC = ? "
                cmd.Parameters.AddWithValue("?", If(_DocSettingDto.WBC, ""))
                sSQLStr = sSQLStr & "       WHERE ASN_SLNO = ?"
                ' The key is added last to match the WHERE placeholder that follows the seven SET
                ' values.
                cmd.Parameters.AddWithValue("?", _DocSettingDto.ApacheAsnSlno)
            End If
            cmd.CommandText = sSQLStr
            ' Runs without a transaction and the affected count is not read, so an update that
            ' matches no row still returns True.
            cmd.ExecuteNonQuery()
            dbConn.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns each settings row with the code and description of all seven lab procedures, joining
    ''' PRODESCRIPTION once per column under its own alias. The inner joins leave out a row if any
    ''' of its codes has no procedure, and without ApacheSlno every row is returned.
    ''' </summary>
    Public Function GetApacheSettings(Optional ByVal ApacheSlno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim dbConn As New OleDb.OleDbConnection
        Dim dtTable As DataTable
        cmd = New OleDb.OleDbCommand
        dtTable = New DataTable
        Dim sSQLStr As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            dbConn.ConnectionString = objAppSettings.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn


            sSQLStr = " SELECT APACHEII_SETTINGS.ASN_SLNO as ApacheSlNo, "
            sSQLStr = sSQLStr & " ARTERIALPH.PD_CODE as ArterialpHCode, "
            sSQLStr = sSQLStr & "ARTERIALPH.PDC_DESC as ArterialpHName, "
            sSQLStr = sSQLStr + "SERUMSODIUM.PD_CODE as SerumSodiumCode, "
            sSQLStr = sSQLStr + "SERUMSODIUM.PDC_DESC as SerumSodiumName, "
            sSQLStr = sSQLStr + "SERUMPOTASSIUM.PD_CODE as SerumPotassiumCode, "
            sSQLStr = sSQLStr + "SERUMPOTASSIUM.PDC_DESC as SerumPotassiumName, "
            sSQLStr = sSQLStr + "HAEMATOCRIT.PD_CODE as HaematocritCode, "
            sSQLStr = sSQLStr + "HAEMATOCRIT.PDC_DESC as HaematocritName, "
            sSQLStr = sSQLStr + "SERUMCREATININEWITH.PD_CODE as SerumCreatinineWithCode, "
            sSQLStr = sSQLStr + "SERUMCREATININEWITH.PDC_DESC as SerumCreatinineWithName, "
            sSQLStr = sSQLStr + "SERUMCREATININEWITHOUT.PD_CODE as SerumCreatinineWithOutCode, "
            sSQLStr = sSQLStr + "SERUMCREATININEWITHOUT.PDC_DESC as SerumCreatinineWithOutName, "
            sSQLStr = sSQLStr + "WBC.PD_CODE as WBCCode, "
            sSQLStr = sSQLStr + "WBC.PDC_DESC as WBCName "
            ' Only the settings table takes the sClinicalUser prefix; the PRODESCRIPTION aliases
            ' do not.
            sSQLStr = sSQLStr & "  FROM " & sClinicalUser & "APACHEII_SETTINGS, "
            sSQLStr = sSQLStr & "       prodescription ArterialpH, "
            sSQLStr = sSQLStr & "       prodescription SerumSodium, "
            sSQLStr = sSQLStr & "       prodescription SerumPotassium, "
            sSQLStr = sSQLStr & "       prodescription Haematocrit, "
            sSQLStr = sSQLStr & "       prodescription SerumCreatinineWith, "
            sSQLStr = sSQLStr & "       prodescription SerumCreatinineWithOut, "
            sSQLStr = sSQLStr & "       prodescription WBC "
            sSQLStr = sSQLStr & "       WHERE APACHEII_SETTINGS.ASC_APH=ArterialpH.PD_CODE "
            sSQLStr = sSQLStr & "       AND APACHEII_SETTINGS.ASC_SERUMSODIUM =SerumSodium.PD_CODE "
            sSQLStr = sSQLStr & "       AND APACHEII_SETTINGS.ASC_SERUMPOTASSIUM  =SerumPotassium.PD_CODE "
            sSQLStr = sSQLStr & "       AND APACHEII_SETTINGS.ASC_HT =Haematocrit.PD_CODE "
            sSQLStr = sSQLStr & "       AND APACHEII_SETTINGS.ASC_SCREATWITHACUTE =SerumCreatinineWith.PD_CODE "
            sSQLStr = sSQLStr & "       AND APACHEII_SETTINGS.ASC_SCREATWITHOUTACUTE =SerumCreatinineWithOut.PD_CODE "
            sSQLStr = sSQLStr & "       AND APACHEII_SETTINGS.ASC_WBC =WBC.PD_CODE "
            ' A null or empty serial adds no condition, which is how the unfiltered list is read.
            If Not String.IsNullOrEmpty(ApacheSlno) Then
                sSQLStr = sSQLStr & "       AND APACHEII_SETTINGS.ASN_SLNO =? "
                cmd.Parameters.AddWithValue("?", ApacheSlno)
            End If
            cmd.CommandText = sSQLStr
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtTable.Load(reader)
            End Using
            dbConn.Close()
            Return dtTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a rights row links the user's group to the menu with the given unique
    ''' ID and its NADD is not null; no match, a null NADD or any error gives False.
    ''' </summary>
    Public Function ChkUserPermission(ByVal _UserCode As String, ByVal _UniqueID As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim dbConn As New OleDb.OleDbConnection
        Dim sSQLStr As String = ""
        Dim dt As New DataTable
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            dbConn.ConnectionString = objAppSettings.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn
            ' ExecuteScalar reads the flag from the first row. "Y" takes group rights per hospital
            ' from USERCLINICS instead of from the user's own GRP_KEY.
            sSQLStr = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = sSQLStr
            Dim Centrallock As Object

            ' Convert.ToString turns a null result into an empty string, so a missing flag takes
            ' the non-central path.
            Centrallock = Convert.ToString(cmd.ExecuteScalar())
            sSQLStr = " SELECT WEBRIGHTS.NADD, "
            sSQLStr += "       WEBRIGHTS.NEDIT, "
            sSQLStr += "       WEBRIGHTS.NDELETE, "
            sSQLStr += "       WEBRIGHTS.US_CODE, "
            sSQLStr += "  USERS.USC_NAME, "
            sSQLStr += "       WEBMENU.CMENU_UNIQUEID, "
            sSQLStr += "       WEBMENU.NSUBMENU_NAME "
            sSQLStr += " from webrights ,webmenu,users  "
            ' The same flag adds USERCLINICS here and its join conditions below, so both parts
            ' must change together.
            If Centrallock = "Y" Then
                sSQLStr += " ,userclinics  "
            End If
            sSQLStr += " where "
            sSQLStr += " webrights.cmodule=webmenu.cmodule"
            sSQLStr += " and webrights.nsubmenu_id=webmenu.nsubmenu_id"
            sSQLStr += " and  webmenu.CMENU_UNIQUEID=? "
            ' Parameters go in as the unique ID, then the hospital code in central mode only, then
            ' the user code, matching the placeholders.
            cmd.Parameters.AddWithValue("?", If(_UniqueID, ""))
            If Centrallock = "Y" Then
                sSQLStr += " and userclinics.grp_key = webrights.grp_key"
                sSQLStr += " and userclinics.US_CODE= users.US_CODE "
                sSQLStr += " and userclinics.MH_CODE=? "
                cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
            Else
                sSQLStr += " and users.grp_key = webrights.grp_key"
            End If
            sSQLStr += " and users.US_CODE=? "
            cmd.Parameters.AddWithValue("?", If(_UserCode, ""))
            cmd.CommandText = sSQLStr

            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            ' Only the first row is checked, and only its NADD column decides the result.
            If dt.Rows.Count > 0 Then
                If Not IsDBNull(dt.Rows(0)("NADD")) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the MANDATORYFIELDS rows marked required ('Y') for a module in the session hospital.
    ''' An empty table means nothing is required, and Nothing means the read failed.
    ''' </summary>
    Public Function GetMandatoryFieldsForModule(ByVal cModuleName As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim dbConn As New OleDb.OleDbConnection
        Dim sSQLStr As String = ""
        Dim dt As New DataTable
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            dbConn.ConnectionString = objAppSettings.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            sSQLStr = " SELECT MDC_MODULE, "
            sSQLStr += "       MDC_SCREEN, "
            sSQLStr += "       MDC_FIELD, "
            sSQLStr += "       MDC_REQ "
            sSQLStr += "  FROM MANDATORYFIELDS "
            sSQLStr += " WHERE MDC_MODULE = ? and MDC_REQ='Y' AND MDC_MHCODE=? "
            ' Module name first, hospital code second, matching the placeholder order.
            cmd.Parameters.AddWithValue("?", If(cModuleName, ""))
            cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            cmd.CommandText = sSQLStr
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            ' Returns with the connection still open; Dispose in Finally closes it.
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists form-use rows of a patient for one visit or admission and form code, with the
    ''' recording user's name. IPOP "OP" matches Vistnumber against VSC_SLNO; any other value,
    ''' including the default empty string, matches it against IP_NO.
    ''' </summary>
    Public Function GetDynFormDetails(ByVal Ptno As String, ByVal Vistnumber As String, ByVal Formcode As String, Optional IPOP As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim dbConn As New OleDb.OleDbConnection
        Dim sSQLStr As String = ""
        Dim dt As New DataTable
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            dbConn.ConnectionString = objAppSettings.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn

            sSQLStr = " SELECT Dyn.DFN_SLNO, "
            sSQLStr += "       Dyn.PT_NO, "
            sSQLStr += "       Dyn.VSC_SLNO, "
            sSQLStr += "       Dyn.IP_NO, "
            sSQLStr += "       Dyn.DO_CODE, "
            sSQLStr += "       Dyn.CK_CODE,Dyn.DFC_OSUSER,Dyn.OFC_MACHINE,U.USC_NAME "
            sSQLStr += "  FROM DynFormUser Dyn,Users U "
            sSQLStr += " WHERE PT_NO = ?  "
            ' A Nothing Ptno or Vistnumber throws on Trim, and the Catch turns that into Nothing.
            cmd.Parameters.AddWithValue("?", Ptno.Trim())
            If IPOP = "OP" Then
                sSQLStr += " AND VSC_SLNO = ? "
            Else
                sSQLStr += " AND IP_NO = ? "
            End If
            ' One parameter serves whichever column was chosen above.
            cmd.Parameters.AddWithValue("?", Vistnumber.Trim())
            sSQLStr += "  AND CK_CODE=? "
            cmd.Parameters.AddWithValue("?", If(Formcode, ""))
            ' The inner join with USERS drops any record whose US_CODE has no user row.
            sSQLStr += "  AND U.US_CODE=DYN.US_CODE "
            cmd.CommandText = sSQLStr
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Pagemode "0", the default, inserts one form-use row; any other Pagemode deletes the rows for
    ''' the patient, visit or admission, and form code. Unlike GetDynFormDetails, the delete matches
    ''' an inpatient admission on Ipnumber rather than Vistnumber.
    ''' </summary>
    Public Function SaveDynFormDetails(ByVal Ptno As String, ByVal Vistnumber As String, ByVal Ipnumber As String, ByVal Docode As String, ByVal Formcode As String, Optional ByVal Pagemode As String = "0", Optional ByVal IPOP As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDb.OleDbCommand
        Dim dbConn As New OleDb.OleDbConnection
        cmd = New OleDb.OleDbCommand
        Dim sSQLStr As String = ""
        Dim scntrlsno As String = ""
        Dim USERMACHINE As String = ""
        Dim Clientmachine As String = ""
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            dbConn.ConnectionString = objAppSettings.GetConnectionString()
            dbConn.Open()
            cmd.Connection = dbConn
            ' The next serial is the current maximum plus 1, or 1 on an empty table.
            sSQLStr = "select nvl(max(DFN_SLNO),0)+1 from DynFormUser"
            cmd.CommandText = sSQLStr
            scntrlsno = cmd.ExecuteScalar()
            ' The client address comes from AppSettings. Environment.UserName is the account the
            ' server process runs under, not the web user, whose code is taken from the session.
            Clientmachine = objAppSettings.GetClientIPAddress
            USERMACHINE = System.Environment.UserName.ToString()
            If Pagemode = "0" Then
                sSQLStr = "INSERT INTO DynFormUser (DFN_SLNO, "
                sSQLStr = sSQLStr & "                                           PT_NO, "
                sSQLStr = sSQLStr & "                                           VSC_SLNO, "
                sSQLStr = sSQLStr & "                                           IP_NO, "
                sSQLStr = sSQLStr & "                                           DO_CODE, "
                sSQLStr = sSQLStr & "                                           CK_CODE,DFC_OSUSER,OFC_MACHINE,US_CODE)"
                sSQLStr = sSQLStr & "     VALUES (?, "
                cmd.Parameters.AddWithValue("?", scntrlsno)
                sSQLStr = sSQLStr & "             ?, "
                cmd.Parameters.AddWithValue("?", If(Ptno, ""))
                sSQLStr = sSQLStr & "             ?, "
                cmd.Parameters.AddWithValue("?", If(Vistnumber, ""))
                sSQLStr = sSQLStr & "             ?, "
                cmd.Parameters.AddWithValue("?", If(Ipnumber, ""))
                sSQLStr = sSQLStr & "             ?, "
                cmd.Parameters.AddWithValue("?", If(Docode, ""))
                ' These four placeholders take form code, OS user name, client address and session
                ' user code, in that order.
                sSQLStr = sSQLStr & "             ?,?, ?,?) "
                cmd.Parameters.AddWithValue("?", If(Formcode, ""))
                cmd.Parameters.AddWithValue("?", If(USERMACHINE, ""))
                cmd.Parameters.AddWithValue("?", If(Clientmachine, ""))
                cmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
            Else
                sSQLStr = "DELETE FROM DynFormUser "
                sSQLStr += " WHERE PT_NO = ?  "
                cmd.Parameters.AddWithValue("?", Ptno.Trim())
                ' "OP" deletes by visit serial; anything else deletes by admission number.
                If IPOP = "OP" Then
                    sSQLStr += " AND VSC_SLNO = ? "
                    cmd.Parameters.AddWithValue("?", Vistnumber.Trim())
                Else
                    sSQLStr += " AND IP_NO = ? "
                    cmd.Parameters.AddWithValue("?", Ipnumber.Trim())
                End If
                sSQLStr += "  AND CK_CODE=? "
                cmd.Parameters.AddWithValue("?", If(Formcode, ""))
            End If
            cmd.CommandText = sSQLStr
            ' The affected count is not read, so a delete that matches no row still returns True.
            cmd.ExecuteNonQuery()
            dbConn.Close()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


End Class
