' Runs read-only lookups with Oracle SQL (NVL, TO_CHAR, (+) outer joins, DUAL) over OLE DB. Each
' method opens its own connection from AppSettings.GetConnectionString, runs one query and returns
' a string or a DataTable filled from a data reader. No state is shared between methods, so they
' can be called in any order. Parameters are positional "?" markers, so the order of the
' AddWithValue calls must match the order of the markers in the SQL text. On an exception a method
' logs it and returns Nothing, which callers must tell apart from an empty result.
Imports System.Data.OleDb

Partial Public Class PharmacyDAL
    ''' <summary>
    ''' Returns the NC_CODE of the NATIONALITY row whose NCC_NATION equals the given text. A NULL
    ''' code yields the empty string and an error yields Nothing.
    ''' </summary>
    Public Function GetNationalityCodeByNationality(ByVal nationality As String) As String
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim command As New OleDbCommand
        Dim ClsAppSetting As New AppSettings
        Dim myTransaction As OleDbTransaction
        Dim sql As String = ""
        Dim NCode As String = ""
        Try
            Connection.ConnectionString = ClsAppSetting.GetConnectionString
            Connection.Open()
            command.Connection = Connection
            ' ADO.NET will not execute a command on a connection that has a pending local
            ' transaction unless the command's Transaction property points to that transaction, so
            ' this line and the next must stay together; nothing here writes to the database.
            myTransaction = Connection.BeginTransaction()
            command.Transaction = myTransaction
            sql = "SELECT NC_CODE FROM NATIONALITY WHERE NCC_NATION=?  "
            command.CommandText = sql
            command.Parameters.AddWithValue("?", If(nationality, ""))
            ' ExecuteScalar returns DBNull when NC_CODE is NULL, which leaves NCode at "". When no
            ' row matches it returns Nothing, which IsDBNull does not treat as DBNull, so Nothing
            ' is assigned and returned. The next line runs the query a second time to read the
            ' value.
            If Not IsDBNull(command.ExecuteScalar()) Then
                NCode = command.ExecuteScalar()
            End If
            Return NCode
        Catch ex As Exception
            ' The log text joins the declaring type name, the method name, the exception message
            ' and the raw URL of the current HTTP request, and the exception object is passed
            ' along as well. The method then returns Nothing instead of rethrowing, as do all the
            ' other methods here.
            Call ClsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the success path and the error path. Dispose also closes the
            ' connection, so it is released on every return, including those in the other methods
            ' that skip the explicit Close.
            command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the distinct items (code, description, category code) that have stock rows for the
    ''' given ouCode and mhcode, optionally narrowed by category and a description substring, sorted
    ''' by description. The join to PHAMEDstock gives one row per stock row, and the GROUP BY on all
    ''' three selected columns folds these back into one row per item.
    ''' </summary>
    Public Function GetItemByCategory(Optional ByVal mhcode As String = "", Optional ByVal ouCode As String = "", Optional ByVal category As String = "", Optional ByVal SearchVal As String = "") As DataTable
        Dim ClsAppSetting As New AppSettings
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim command As New OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim sql2 As String = ""
        Dim clinicalUser As String = ""
        Try
            Connection.ConnectionString = ClsAppSetting.GetConnectionString
            Connection.Open()
            clinicalUser = ClsAppSetting.GetClinicalUser()
            command.Connection = Connection
            sql = "SELECT MEDDESC.IT_CODE, "
            sql += "  MEDDESC.ITC_DESC , "
            sql += "  MEDDESC.MC_CODE "
            sql += "FROM MEDDESC , "
            sql += "  PHAMEDstock "
            sql += "WHERE  PHAMEDstock.IT_CODE = MEDDESC.IT_CODE "
            sql += "AND PHAMEDstock.ou_code                 =? "
            ' Each parameter is added right after the SQL fragment that holds its marker, which
            ' keeps the positional order correct even though two filters are optional. Moving an
            ' AddWithValue call away from its fragment would bind values to the wrong markers.
            command.Parameters.AddWithValue("?", If(ouCode, ""))
            sql += "AND PHAMEDstock.PHC_MHCODE                 =? "
            command.Parameters.AddWithValue("?", If(mhcode, ""))
            ' In Visual Basic a Nothing string compares equal to "", so an omitted or Nothing
            ' category skips this filter and items of every category are returned.
            If category <> "" Then
                sql += "AND MEDDESC.MC_CODE                 =?  "
                command.Parameters.AddWithValue("?", category)
            End If
            If SearchVal <> "" Then
                sql += "AND (MEDDESC.ITC_DESC LIKE ?)"
                ' The search text is wrapped in % wildcards for a contains match: SearchVal "para"
                ' binds "%para%", which matches any description with "para" anywhere in it. A % or
                ' _ typed into SearchVal still acts as a wildcard.
                command.Parameters.AddWithValue("?", "%" & SearchVal & "%")
            End If
            sql += "GROUP BY MEDDESC.IT_CODE, "
            sql += "  MEDDESC.ITC_DESC , "
            sql += "  MEDDESC.MC_CODE "
            sql += "ORDER BY MEDDESC.ITC_DESC ASC "
            command.CommandText = sql
            ' Load reads the reader to the end and builds the table's columns from the SELECT
            ' list. The Using block closes the reader before the connection is closed.
            Using result As OleDbDataReader = command.ExecuteReader
                dt.Load(result)
            End Using
            Connection.Close()
            Return dt
        Catch ex As Exception
            Call ClsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every stock row for one item code at one ouCode, with the item's description and
    ''' alias from MEDDESC and the supplier's name. MEDDESC is an inner join, so a stock row whose
    ''' item is not in MEDDESC is dropped. The (+) on supplier keeps stock rows whose SU_CODE
    ''' matches no supplier.
    ''' </summary>
    Public Function GetMedicineDetailsByCategory(Optional ByVal itCode As String = "", Optional ByVal ouCode As String = "") As DataTable
        Dim ClsAppSetting As New AppSettings
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim command As New OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim sql2 As String = ""
        Dim clinicalUser As String = ""
        Try
            Connection.ConnectionString = ClsAppSetting.GetConnectionString
            Connection.Open()
            clinicalUser = ClsAppSetting.GetClinicalUser()
            command.Connection = Connection
            sql = "SELECT phamedstock.IT_CODE, "
            sql += "  ITC_DESC, "
            sql += "  ITC_ALIAS, "
            sql += "  NVL(phamedstock.SU_CODE,'')SU_CODE, "
            sql += " NVL(supplier.SUC_NAME,'')SUC_NAME, "
            sql += "  nvl(ITC_DOCNO,'')ITC_DOCNO, "
            ' Document and expiry dates come back as day/month/year text, so callers receive
            ' strings, not DateTime values, in ITD_DOCDT and ITD_EXPDATE.
            sql += "  to_char(ITD_DOCDT,'dd/MM/yyyy')ITD_DOCDT, "
            sql += "  nvl(ITC_DOCTYPE,'')ITC_DOCTYPE, "
            sql += "  nvl(ITC_SLNO,'')ITC_SLNO, "
            sql += "  NVL(ITC_BATCHNO,'')ITC_BATCHNO, "
            sql += "  to_char(ITD_EXPDATE,'dd/MM/yyyy')ITD_EXPDATE, "
            ' NVL turns a NULL quantity, purchase rate or MRP into 0, so these columns hold
            ' numbers even for incomplete stock rows.
            sql += "  nvl(phamedstock.ITN_QTY,0)ITN_QTY, "
            sql += "  phamedstock.ITC_PURTYPE, "
            sql += "  nvl(phamedstock.ITN_PRATE,0)ITN_PRATE, "
            sql += "  nvl(phamedstock.ITN_MRP,0)ITN_MRP, "
            sql += "  phamedstock.ITC_MRPTYPE, "
            sql += "  phamedstock.ITN_STRIP, "
            sql += "  phamedstock.ITN_PACK, "
            sql += "  phamedstock.ou_CODE, "
            sql += "  phamedstock.ITN_ORIGINALMRP, "
            sql += "  PDN_BARCODE, "
            ' bprint and nocopy are constant columns, 'N' and 0 on every row, and are read from no
            ' table.
            sql += "  'N' bprint, "
            sql += "  0 nocopy "
            sql += "FROM phamedstock, "
            sql += "  meddesc,supplier "
            sql += "WHERE meddesc.it_code   = phamedstock.it_code "
            sql += "AND  PHAMEDstock.SU_CODE  = supplier.SU_CODE(+)"
            ' Two markers are bound in text order: the item code first, then ouCode.
            sql += "AND phamedstock.it_code = ? "
            command.Parameters.AddWithValue("?", If(itCode, ""))
            sql += "AND phamedstock.ou_code =?"
            command.Parameters.AddWithValue("?", If(ouCode, ""))
            command.CommandText = sql
            Using result As OleDbDataReader = command.ExecuteReader
                dt.Load(result)
            End Using
            Connection.Close()
            Return dt
        Catch ex As Exception
            Call ClsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of the database function last_barcode evaluated for today's date.
    ''' Selecting from DUAL makes the query return exactly one row.
    ''' </summary>
    Public Function GenerateBarCode() As String
        Dim ClsAppSetting As New AppSettings
        Dim command As New OleDbCommand
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim sql As String = ""
        Dim barcode As String = ""
        Try
            Connection.ConnectionString = ClsAppSetting.GetConnectionString
            Connection.Open()
            command.Connection = Connection
            ' Today's date is formatted with the invariant culture, so the text always matches the
            ' 'dd/MM/yyyy' mask that TO_DATE uses to parse it on the server, whatever the web
            ' server's regional settings.
            sql = " Select last_barcode(to_date('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')) from dual "
            command.CommandText = sql
            ' The scalar is converted to String implicitly. A NULL from the function cannot be
            ' converted, so it ends in the Catch block and the method returns Nothing.
            barcode = command.ExecuteScalar
            Return barcode
        Catch ex As Exception
            Call ClsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the single latest bill header, the one with the highest BMC_SLNO, for the given
    ''' civil card number and mhCode. The header is joined to its doctor, salutation, patient type,
    ''' customer, referring doctor, bed, credit authority, department, pharmacy parameter, scheme
    ''' and nationality descriptions. A card with no bill gives an empty table.
    ''' </summary>
    Public Function PB_BilledDetailsByEmiratesID(ByVal emiratesID As String, ByVal mhCode As String) As DataTable
        Dim ClsAppSetting As New AppSettings
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim command As New OleDbCommand
        Dim sql As String = ""
        Dim data As New DataTable
        Try
            Connection.ConnectionString = ClsAppSetting.GetConnectionString
            Connection.Open()
            command.Connection = Connection
            sql += "SELECT PBILLMAST.BMC_CACR , "
            sql += "  PBILLMAST.BMC_IPOP , "
            sql += "  PBILLMAST.PT_NO , "
            sql += "  PBILLMAST.sa_code , "
            sql += "  PBILLMAST.HOC_PTNAME , "
            sql += "  PBILLMAST.DO_CODE , "
            sql += "  PBILLMAST.CU_CODE , "
            sql += "  PBILLMAST.BMN_DISPER , "
            sql += "  PBILLMAST.BD_CODE , "
            sql += "  TO_CHAR(PBILLMAST.BMD_DATE,'dd/mm/yyyy') BMD_DATE , "
            ' billdate is a second text copy of BMD_DATE that includes a 12-hour time with am/pm,
            ' next to the date-only BMD_DATE.
            sql += "  TO_CHAR(PBILLMAST.BMD_DATE,'dd-Mon-yyyy HH12:MI pm')billdate, "
            sql += "  PBILLMAST.BM_NO, "
            sql += "  PBILLMAST.BMC_SLNO, "
            sql += "  PBILLMAST.PC_CNTRCODE, "
            sql += "  PBILLMAST.BMN_GRAMT , "
            sql += "  PBILLMAST.BMN_NETAMT, "
            sql += "  PBILLMAST.BMN_COLLECTED , "
            sql += "  PBILLMAST.BMN_BALANCE , "
            sql += "  PBILLMAST.BMN_ADJPAID , "
            sql += "  PBILLMAST.BMN_ADJRECV , "
            sql += "  NVL(PBILLMAST.BMN_DISAMT,'0') BMN_DISAMT, "
            sql += "  PBILLMAST.IP_NO , "
            sql += "  PBILLMAST.DA_CODE, "
            sql += "  PBILLMAST.BMC_CASHTYPE, "
            sql += "  PBILLMAST.BMC_NAME, "
            sql += "  TO_CHAR( PBILLMAST.BMD_CHQDATE,'dd/mm/yyyy') BMD_CHQDATE, "
            sql += "  PBILLMAST.BMC_NO, "
            sql += "  PBILLMAST.BMC_INSCLAME, "
            sql += "  PBILLMAST.VSC_SLNO, "
            sql += "  PBILLMAST.INS_SLNO, "
            sql += "  NVL(PBILLMAST.SC_CODE,'')SC_CODE, "
            sql += "  PBILLMAST.BMC_ACCNO, "
            sql += "  TO_CHAR(PBILLMAST.BMD_EXPDATE,'dd/mm/yyyy') BMD_EXPDATE, "
            sql += "  PBILLMAST.co_code, "
            sql += "  PBILLMAST.BMC_CCCODE, "
            sql += "  PBILLMAST.INS_PHAPPROVALCODE, "
            sql += "  PBILLMAST.BMN_YEARAGE , "
            sql += "  PBILLMAST.BMN_MONTHAGE, "
            sql += "  PBILLMAST.BMN_DAYAGE, "
            sql += "  NVL(PBILLMAST.bmc_pinhouse,'N') bmc_pinhouse, "
            sql += "  PBILLMAST.BMC_REFDOCODE, "
            sql += "  PBILLMAST.BMC_MOBILENO, "
            sql += "  PBILLMAST. BMC_LOADD2, "
            sql += "  PBILLMAST.BMC_LOADD1 , "
            sql += "  PBILLMAST.dc_code, "
            sql += "  ''discategory, "
            sql += "  ''disauthority , "
            sql += "  PBILLMAST.CA_CODE , "
            sql += "  PBILLMAST.bmc_ptcode, "
            sql += "  PBILLMAST.BMC_CCAUTHCODE, "
            sql += "  PBILLMAST.PTC_SEX, "
            sql += "  DOCTOR.DOC_NAME, "
            sql += "  SALUTATION.SAC_ALIAS, "
            sql += "  PATTYPE.PTC_DESC, "
            sql += "  CUSTOMER.CUC_NAME, "
            sql += "  REFDOCTOR.DOC_NAME REFDOCTORN , "
            sql += "  BED.BDC_NO, "
            sql += "  CREDITAUTHAUTHORITY.CAC_DESC, "
            sql += "  DEPARTMENT.DPC_DESC, "
            sql += "  PHAPARAM.PHC_TINNUMBER, "
            sql += "  PBILLMAST.BMN_BILLTOCKEN, "
            sql += " nvl(schememast.scc_desc,'')scc_desc, "
            ' This scalar subquery does not depend on the outer row. It finds the latest bill for
            ' the card and mhCode again and returns the insurance name for that bill's INS_SLNO.
            ' Its two markers come first in the text, so emiratesID and mhCode are bound before
            ' the markers in the WHERE clause.
            sql += "   (select inc_desc from insurancemaster,patinsurance where insurancemaster.in_code=patinsurance.in_code and ins_slno=(select ins_slno from pbillmast where  PBILLMAST.BMC_SLNO  = (SELECT MAX(PBILLMAST.BMC_SLNO) " & _
                            " FROM PBILLMAST " & " WHERE PBILLMAST.BMC_CIVILCARDNO = ?  AND PBILLMAST.mh_code = ?)))inc_desc, "
            command.Parameters.AddWithValue("?", If(emiratesID, ""))
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            ' po_name is correlated with the outer bill: it picks the policy whose sc_code,
            ' in_code and mh_code line up with the bill's SC_CODE, its INS_SLNO entry in
            ' patinsurance and its MH_CODE.
            sql += " ( select poc_name from policymaster,patinsurance  "
            sql += "  where(policymaster.po_code = patinsurance.po_code)"
            sql += "and  policymaster.in_code=patinsurance.in_code"
            sql += " and policymaster.sc_code=PBILLMAST.sc_code"
            sql += " and patinsurance.ins_slno =PBILLMAST.ins_slno and policymaster.mh_code=PBILLMAST.mh_code)po_name, "
            sql += "  NVL(PBILLMAST.BMC_CIVILCARDNO,'')BMC_CIVILCARDNO, "
            sql += "  NVL(PBILLMAST.BMC_NATIONALITY,'')BMC_NATIONALITY, "
            sql += "  NVL(NATIONALITY.NCC_NATION,'')NCC_NATION "
            sql += "FROM PBILLMAST, "
            sql += "  doctor , "
            sql += "  salutation, "
            sql += "  pattype, "
            sql += "  customer, "
            sql += "  refdoctor, "
            sql += "  bed, "
            sql += "  CREDITAUTHAUTHORITY, "
            sql += "  department, "
            sql += "  phaparam, "
            sql += "  SPECIALITY,schememast,NATIONALITY "
            sql += "WHERE  "
            ' Conditions without (+) are inner joins. A bill whose doctor, salutation, PHAPARAM
            ' row for its OU_CODE, doctor's speciality or department is missing returns no row at
            ' all, while the (+) tables only leave their columns empty. DO_CODE is compared a
            ' second time further down, with the same effect.
            sql += " DOCTOR.DO_CODE                =PBILLMAST.DO_CODE "
            sql += "AND SALUTATION.SA_CODE            =PBILLMAST.SA_CODE "
            sql += "AND PATTYPE.PT_CODE(+)            =PBILLMAST.BMC_PTCODE "
            sql += "AND CUSTOMER.CU_CODE(+)           =PBILLMAST.CU_CODE "
            sql += "AND REFDOCTOR.DO_CODE (+)         =PBILLMAST.BMC_REFDOCODE "
            sql += "AND CREDITAUTHAUTHORITY.CA_CODE(+)=PBILLMAST.CA_CODE "
            sql += "AND PHAPARAM.OU_CODE              =PBILLMAST.OU_CODE "
            sql += "AND BED.BD_CODE(+)                =PBILLMAST.BD_CODE "
            sql += "AND PBILLMAST.DO_CODE             =DOCTOR.DO_CODE "
            sql += "AND DOCTOR.SP_CODE                = SPECIALITY.SP_CODE "
            sql += "AND SPECIALITY.DP_CODE            =department.DP_CODE "
            sql += "AND pbillmast.SC_CODE             =schememast.SC_CODE(+) "
            sql += "AND pbillmast.BMC_NATIONALITY     =NATIONALITY.NC_CODE(+) "
            sql += "AND  PBILLMAST.MH_CODE          = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            ' There are five markers in all, bound in text order: emiratesID and mhCode for the
            ' inc_desc subquery, mhCode for this bill, then emiratesID and mhCode for the
            ' highest-serial subquery. Adding a marker anywhere above means inserting its
            ' AddWithValue call at the matching position.
            sql += "AND  PBILLMAST.BMC_SLNO=(select max(PBILLMAST.BMC_SLNO) from PBILLMAST where PBILLMAST.BMC_CIVILCARDNO  = ? and PBILLMAST.mh_code  = ?) "
            command.Parameters.AddWithValue("?", If(emiratesID, ""))
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            command.CommandText = sql
            Using reader As OleDbDataReader = command.ExecuteReader
                data.Load(reader)
            End Using
            Return data
        Catch ex As Exception
            Call ClsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns patient rows whose PTC_CIVILCARDNO equals the given card number, with salutation,
    ''' patient type, nationality, scheme, doctor and customer descriptions. Because visitkey is
    ''' outer-joined on PT_NO, a patient yields one row per visit, newest first, and a patient with
    ''' no visit still yields one row with empty visit columns.
    ''' </summary>
    Public Function BL_PatientinfoByEmiratesID(Optional ByVal emiratesID As String = "") As DataTable
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim command As New OleDbCommand
        Dim ClsAppSetting As New AppSettings
        Dim sql As String = ""
        Dim data As New Data.DataTable
        Try
            Connection.ConnectionString = ClsAppSetting.GetConnectionString
            Connection.Open()
            command.Connection = Connection
            sql = " SELECT patient.ptc_ptname,NVL(patient.PT_NO,'')PT_NO, "
            sql += "       patient.pt_code, "
            sql += "       patient.cu_code, "
            sql += "       patient.sa_code, "
            sql += "       patient.ptc_loadd1, "
            sql += "       patient.ptc_loadd2, "
            sql += "       patient.ptc_mobile, "
            sql += "       patient.ptn_yearage, "
            sql += "       patient.ptn_monthage, "
            sql += "       patient.ptn_dayage, "
            sql += "       patient.ptc_sex, "
            sql += "       patient.ptc_ladocode, "
            sql += "       patient.ptn_deposit, "
            sql += "       patient.ptc_nationality, "
            sql += "       patient.or_code,PATIENT.ptc_ladocode, "
            sql += "       patient.PTC_TYPE, "
            sql += "       NVL (patient.ptc_mlc, 'N') ptc_mlc, "
            sql += "       visitkey.SC_CODE,"
            sql += "       visitkey.vsc_pkcode, "
            sql += "       visitkey.ins_slno, "
            sql += "       salutation.SAC_ALIAS, "
            sql += "       pattype.PTC_DESC,NVL(patient.NC_CODE,'')NC_CODE,NVL(nationality.NCC_NATION,'')NCC_NATION, "
            ' DO_CODE is an alias of ptc_ladocode and bd_code is a constant empty column, so the
            ' table carries these names alongside the patient columns.
            sql += "       SCHEMEMAST.SCC_DESC,DOCTOR.DOC_NAME,PATIENT.ptc_ladocode DO_CODE,CUSTOMER.CUC_NAME,'' bd_code "
            sql += "  FROM patient ,salutation,pattype,SCHEMEMAST,doctor,visitkey,customer,nationality "
            sql += " WHERE SALUTATION.SA_CODE(+) =PATIENT.SA_CODE  and PATTYPE.PT_CODE(+) =PATIENT.PT_CODE and PATIENT.CU_CODE=customer.cu_code(+)"
            ' PTC_STATUS(+)='Y' is part of the outer join, not a filter on patients. A patient
            ' whose type is not marked 'Y' keeps the row but gets an empty PTC_DESC.
            sql += "  and SCHEMEMAST.SC_CODE(+) =visitkey.SC_CODE  and PATTYPE.PTC_STATUS(+) ='Y' and visitkey.PT_NO(+)=PATIENT.pt_no "
            sql += "  and patient.NC_CODE =nationality.NC_CODE(+) "
            sql += "  AND  DOCTOR.DO_CODE (+)=PATIENT.ptc_ladocode  and patient.PTC_CIVILCARDNO = ? "
            command.Parameters.AddWithValue("?", If(emiratesID, ""))
            sql += " order by visitkey.VSD_DATE desc "
            command.CommandText = sql
            Using result As OleDbDataReader = command.ExecuteReader
                data.Load(result)
            End Using
            Connection.Close()
            Return data
        Catch ex As Exception
            Call ClsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the SGST percent, CGST percent and TX_CODE for one item from MEDDESC. NVL gives 0, 0
    ''' and '0' when a value is unset, and an unknown item gives an empty table.
    ''' </summary>
    Public Function GetGSTDetails(Optional ByVal itCode As String = "") As DataTable
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim command As New OleDbCommand
        Dim ClsAppSetting As New AppSettings
        Dim sql As String = ""
        Dim data As New Data.DataTable
        Try
            Connection.ConnectionString = ClsAppSetting.GetConnectionString
            Connection.Open()
            command.Connection = Connection
            sql = " SELECT nvl(ITN_SGSTPER,0)ITN_SGSTPER,nvl(ITN_CGSTPER,0)ITN_CGSTPER,NVL(TX_CODE,'0')TX_CODE "
            sql += "  FROM MEDDESC "
            sql += " WHERE it_code = ? "
            command.Parameters.AddWithValue("?", If(itCode, ""))
            command.CommandText = sql
            Using result As OleDbDataReader = command.ExecuteReader
                data.Load(result)
            End Using
            Connection.Close()
            Return data
        Catch ex As Exception
            Call ClsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns ITN_GENDISPER for one item as a string, or '0' when the column is NULL. For an
    ''' unknown item ExecuteScalar returns Nothing, so callers get Nothing both when nothing matches
    ''' and when an error occurs.
    ''' </summary>
    Public Function GetDefaultDiscPercByMedicine(ByVal itCode As String) As String
        Dim ClsAppSetting As New AppSettings
        Dim command As New OleDbCommand
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim sql As String = ""
        Dim gendisper As String = ""
        Try
            Connection.ConnectionString = ClsAppSetting.GetConnectionString
            Connection.Open()
            command.Connection = Connection
            sql = " SELECT NVL(ITN_GENDISPER,'0')ITN_GENDISPER FROM MEDDESC WHERE IT_CODE=? "
            command.CommandText = sql
            command.Parameters.AddWithValue("?", If(itCode, ""))
            gendisper = command.ExecuteScalar
            Return gendisper
        Catch ex As Exception
            Call ClsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the meddesc, gen_desc and otherallergy columns of vw_patientallergies for one
    ''' patient number, one row per matching view row. A patient with no entries gives an empty
    ''' table, not Nothing.
    ''' </summary>
    Public Function GetAllergeticMedicineDetails(ByVal ptno As String) As DataTable
        Dim Connection As New System.Data.OleDb.OleDbConnection
        Dim command As New OleDbCommand
        Dim ClsAppSetting As New AppSettings
        Dim sql As String = ""
        Dim data As New Data.DataTable
        Try
            Connection.ConnectionString = ClsAppSetting.GetConnectionString
            Connection.Open()
            command.Connection = Connection
            sql = " Select meddesc,gen_desc,otherallergy "
            sql += "  FROM vw_patientallergies "
            sql += " WHERE pt_no = ? "
            command.Parameters.AddWithValue("?", If(ptno, ""))
            command.CommandText = sql
            Using result As OleDbDataReader = command.ExecuteReader
                data.Load(result)
            End Using
            Connection.Close()
            Return data
        Catch ex As Exception
            Call ClsAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            Connection.Dispose()
        End Try
    End Function
End Class
