' Reads and writes the records behind a credit note raised against a bill keyed by DMC_SLNO, over
' OLE DB against an Oracle schema. The Fetch methods load the bill header and its room, service,
' visit, pharmacy, general bill and surgery lines, while GET_RINO, GET_RICSLNO and GET_FINYEAR
' return single values computed by database functions. savetomaster writes IPREFUNDMAST,
' IPREFUNDDETL and IPREFUNDITEMDETL in one transaction, and the searchload methods read those rows
' back by RIC_SLNO. Billcancel marks all three tables 'C' and logs to APPLOG.
' CheckTransactionBlock, InsertTransactionBlock and RemoveTransactionBlock read, add and delete
' TRANSBLCKIPLOG rows that mark a record as open for editing.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Holds no fields. Each method builds its own AppSettings, OleDbConnection and OleDbCommand, so
''' calls share nothing except the database and the ASP.NET session value HoCode that several
''' queries read. OLE DB binds '?' markers by position and ignores parameter names, so in every
''' method the AddWithValue calls must stay in the same order as the markers in the SQL text. On
''' failure the methods log through SaveTextToFile and return Nothing, 0, False or "failed" instead
''' of throwing, so callers must test what comes back.
''' </summary>
Public Class IPcreditnoteDAL
 ''' <summary>
 ''' Finds the bill whose dm_no equals billno on the calendar day of billdate, for the session's
 ''' HoCode, and returns dmc_slno and a payable figure. Payable is ABS(NVL(DMN_FINALPTPAYABLE,0))
 ''' minus NVL(DMN_CHRECVD,0). With -1500 and 200 stored it is 1500 - 200 = 1300, and with both
 ''' columns null it is 0. An empty table means no bill matched; Nothing means the query failed.
 ''' </summary>
 Public Function GET_DMCSLNO(ByVal billno As String, ByVal billdate As Date) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = "SELECT dmc_slno, (ABS (NVL (DMN_FINALPTPAYABLE, 0)) - NVL (DMN_CHRECVD, 0)) payable FROM disbillmast WHERE dm_no = ? "
   ' The day is written into the SQL text rather than bound. billdate is formatted as dd/MM/yyyy
   ' with the invariant culture, so the digits always fit the 'dd/MM/yyyy hh24:mi:ss' mask
   ' whatever the server culture. The range runs from 00:00:00 to 23:59:59 of that day, and
   ' billdate's own time is dropped: a value of 14:30 on day D still matches every bill dated D.
   Query += " AND dmd_date between  to_date('" & billdate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')" & _
       " and to_date('" & billdate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
   Query = Query & " and MH_Code=?"
   MyDataCommand.CommandText = Query
   ' Binding order follows the markers: dm_no first, then MH_Code. If(billno, "") sends an empty
   ' string when billno is Nothing. Convert.ToString turns a missing HoCode session entry into an
   ' empty string, so neither parameter is ever bound as Nothing.
   MyDataCommand.Parameters.AddWithValue("?", If(billno, ""))
   MyDataCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
   ' The Using block disposes the reader as soon as Load has consumed every row, before the
   ' connection is closed.
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    ' DataTable.Load names the columns after the select aliases, so callers read dmc_slno and
    ' payable by those names; the same applies to every aliased column in this class.
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   ' Logs the class name, method name, message and request URL through SaveTextToFile, then
   ' returns Nothing. The Finally block still disposes the command and connection; on the success
   ' path this follows the explicit Close.
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns a one-row table whose column rino is the result of the database function
 ''' GEN_IPRETURN_BILLNO, called with billtype and mhcode in that order. Selecting from dual lets a
 ''' scalar function run through an ordinary reader. A Nothing argument is sent as an empty string.
 ''' </summary>
 Public Function GET_RINO(ByVal billtype As String, ByVal mhcode As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = "select GEN_IPRETURN_BILLNO(?,?) rino from dual"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(billtype, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(mhcode, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns column ricslno from GEN_IPREFUND_SLNO. Its first argument is the year from the database
 ''' server's sysdate, not the web server clock, so a call near a year boundary uses the year the
 ''' database sees. Only mhcode is bound, for the single marker.
 ''' </summary>
 Public Function GET_RICSLNO(ByVal mhcode As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = "select GEN_IPREFUND_SLNO(extract(year from sysdate),?) ricslno from dual"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(mhcode, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns column finyear from FN_GETFINYEAR evaluated at the database's sysdate. No parameters
 ''' are bound because the query has no markers.
 ''' </summary>
 Public Function GET_FINYEAR() As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = "select FN_GETFINYEAR(sysdate) finyear from dual"
   MyDataCommand.CommandText = Query
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Reports whether a bill is held by another edit, using TRANSBLCKIPLOG rows for module IP with
 ''' trc_pkslno = dmcslno. Screen 'DBED' is checked first and yields a message naming the machine
 ''' and user. Only when no 'DBED' row exists is screen 'CNGN' counted. When neither lock exists it
 ''' returns the text "null", not Nothing, so callers must compare with that string. Nothing comes
 ''' back only after an exception.
 ''' </summary>
 Public Function CheckTransactionBlock(ByVal dmcslno As String) As String
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim MyDataTable2 As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   ' The inner join with USERS on US_CODE means a 'DBED' row whose trc_EDUSCODE has no USERS entry
   ' is not found here. In that case the method goes on to the 'CNGN' check as though no 'DBED'
   ' lock existed.
   Query = " SELECT TRANSBLCKIPLOG.trc_MACHINE, TRANSBLCKIPLOG.trc_OSUSER, TRANSBLCKIPLOG.trc_EDUSCODE,USERS.USC_NAME FROM TRANSBLCKIPLOG,USERS WHERE TRANSBLCKIPLOG.trc_module = 'IP' AND TRANSBLCKIPLOG.trc_screen = 'DBED' AND TRANSBLCKIPLOG.trc_pkslno = ?  "
   Query += " AND USERS.US_CODE=TRANSBLCKIPLOG.trc_EDUSCODE  "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   If MyDataTable.Rows.Count > 0 Then
    Dim Transactionblock As String
    ' Only the first matching row is reported when several 'DBED' rows exist for the same key.
    Transactionblock = "This Discharge Bill is taken in Machine :" & MyDataTable.Rows(0).Item("TRC_MACHINE").ToString & ", Editing user :" & MyDataTable.Rows(0).Item("USC_NAME").ToString & "."
    Return Transactionblock
   End If
   Query = "SELECT COUNT (trc_module) cnt FROM TRANSBLCKIPLOG WHERE trc_module = 'IP' AND trc_screen = 'CNGN' AND trc_pkslno = ?"
   MyDataCommand.CommandText = Query
   ' The command is reused, so the parameter from the first query is cleared before binding again.
   ' Otherwise the second statement, which has one marker, would carry the old value as well as
   ' the new one.
   MyDataCommand.Parameters.Clear()
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   ' A separate table is loaded so the count row is not merged into the table that holds the
   ' 'DBED' result.
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable2.Load(MyDataReader)
   End Using
   ' COUNT always returns exactly one row, so Rows(0) exists even when no lock is present. A count
   ' of 0 leads to the "null" string.
   If Convert.ToDouble(MyDataTable2.Rows(0).Item("cnt").ToString) > 0 Then
    Dim Transactionblock As String
    Transactionblock = "This Bill is  Opened for edit in another Machine."
    Return Transactionblock
   Else
    Return "null"
   End If
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Builds the bill header for one DMC_SLNO with two queries on the same connection. The first
 ''' reads the admission's PATINSURANCE codes and picks a mode: TP_CODE when it is not null,
 ''' otherwise IN_CODE, otherwise neither. The second query's policy subqueries and their markers
 ''' depend on that mode, so the column set stays the same while the join rule changes. An empty
 ''' table means no bill; Nothing means failure.
 ''' </summary>
 Public Function FetchDisBillDetails(ByVal dmcslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  ' Both variables are assigned on every path through the first query's branches, including when
  ' it returns no rows, so the tests below never read an unset value.
  Dim Insurancetype, inscode As String
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Dim MyDataTable3 As New DataTable
   ' The first query uses inner joins from DISBILLMAST to IPADMISS and PATINSURANCE. An admission
   ' with no INS_SLNO, or with no PATINSURANCE row, therefore returns zero rows, and both codes
   ' end empty.
   Query += "SELECT PATINSURANCE.IN_CODE IN_CODE,PATINSURANCE.TP_CODE TP_CODE "
   Query += " FROM PATINSURANCE,IPADMISS,DISBILLMAST "
   Query += "WHERE DISBILLMAST.DMC_SLNO=? "
   Query += "AND IPADMISS.IP_NO=DISBILLMAST.IP_NO "
   Query += "AND  PATINSURANCE.INS_SLNO=IPADMISS.INS_SLNO "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable3.Load(MyDataReader)
    ' Example: TP_CODE null and IN_CODE present gives inscode = IN_CODE and Insurancetype = "",
    ' which later selects the in_code policy join. When TP_CODE is present, IN_CODE is ignored
    ' even if it is also filled. When both are null the result is the same as having no row.
    If MyDataTable3.Rows.Count > 0 Then
     If IsDBNull(MyDataTable3.Rows(0).Item("TP_CODE")) = False Then
      inscode = ""
      Insurancetype = MyDataTable3.Rows(0).Item("TP_CODE").ToString
     ElseIf IsDBNull(MyDataTable3.Rows(0).Item("IN_CODE")) = False Then
      inscode = MyDataTable3.Rows(0).Item("IN_CODE").ToString
      Insurancetype = ""
     Else
      inscode = ""
      Insurancetype = ""
     End If
    Else
     inscode = ""
     Insurancetype = ""
    End If
   End Using
   ' The connection is closed and reopened between the two queries, and the first query's
   ' parameter is cleared, so the second statement starts with no bound values.
   MyConnection.Close()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   MyDataCommand.Parameters.Clear()
   ' The insurance subquery's marker is bound right after its text is appended. Each branch below
   ' follows the same rule, which keeps the AddWithValue order equal to the marker order whichever
   ' branch runs.
   Query = "  select disbillmast.DM_NO, disbillmast.DMD_DATE, disbillmast.DMC_CACR,customer.CUC_NAME,ipadmiss.ins_slno,  "
   Query += " (select insurancemaster.inc_desc from insurancemaster,patinsurance where insurancemaster.in_code=patinsurance.in_code "
   Query += "and patinsurance.ins_slno= ipadmiss.ins_slno  and ipadmiss.ip_no=disbillmast.ip_no and disbillmast.dmc_slno=?  )insurance, "
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   ' Marker count by mode. In TP_CODE or IN_CODE mode two subqueries with one marker each are
   ' added, giving four markers together with the insurance and final WHERE markers. With neither
   ' code, policyname and policyno are empty literals and the statement has only two markers.
   If Insurancetype <> "" Then
    ' In TP_CODE mode the policy name is matched through policymaster.tp_code; in IN_CODE mode it
    ' is matched through policymaster.in_code. Both modes also require the policy's mh_code to
    ' equal the admission's ipc_mhcode.
    Query += "(select distinct policymaster.poc_name from policymaster,patinsurance where patinsurance.ins_slno= ipadmiss.ins_slno  "
    Query += "and ipadmiss.ip_no=disbillmast.ip_no and ipadmiss.ipc_mhcode=policymaster.mh_code and policymaster.po_code   = patinsurance.po_code"
    Query += " and policymaster.tp_code=patinsurance.tp_code and disbillmast.dmc_slno=?  )  policyname, "
    MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
    Query += "(select patinsurance.ins_policyno from patinsurance where patinsurance.ins_slno= ipadmiss.ins_slno  "
    Query += "and ipadmiss.ip_no=disbillmast.ip_no and disbillmast.dmc_slno=?   ) policyno, "
    MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Else
    If inscode <> "" Then
     Query += "(select distinct policymaster.poc_name from policymaster,patinsurance where  patinsurance.ins_slno= ipadmiss.ins_slno  "
     Query += "and ipadmiss.ip_no=disbillmast.ip_no and ipadmiss.ipc_mhcode=policymaster.mh_code and policymaster.po_code   = patinsurance.po_code "
     Query += "and policymaster.in_code=patinsurance.in_code and disbillmast.dmc_slno=?  )  policyname, "
     MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
     Query += "(select patinsurance.ins_policyno from patinsurance where patinsurance.ins_slno= ipadmiss.ins_slno  and ipadmiss.ip_no=disbillmast.ip_no "
     Query += "and disbillmast.dmc_slno=?   ) policyno, "
     MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
    Else
     ' Oracle treats '' as NULL. These literals, and every NVL(x, '') in this class, therefore
     ' come back as DBNull rather than an empty string.
     Query += "''policyname, "
     Query += "''policyno, "
    End If
   End If
   ' doname and sacalias are scalar subqueries, so a bill whose DO_CODE or SA_CODE has no doctor
   ' or salutation row keeps its row with a null value there.
   Query += "SCC_DESC scheme,PTC_PTNAME, PTC_SEX, disbillmast.DO_CODE,  "
   Query += "(select doc_name from doctor where doctor.do_code= disbillmast.DO_CODE) doname, "
   Query += "IPD_DATE, IPD_DISC, ipadmiss.sa_code, "
   Query += "(select sac_alias from salutation where ipadmiss.sa_code=salutation.sa_code ) sacalias, "
   ' Age shows the largest non-zero unit: PTN_YEARAGE if non-zero, else PTN_MONTHAGE, else
   ' PTN_DAYAGE, else '0'. With year 0 and month 7 the result is '7 M' whatever the days; with
   ' year 45 it is '45 Y' regardless of the other two.
   Query += "TO_CHAR(decode(nvl(PTN_YEARAGE,0),0,decode(nvl(PTN_MONTHAGE,0),0,decode(nvl(PTN_DAYAGE,0),0,'0',  "
   Query += "to_char(PTN_DAYAGE)||' D'),to_char(PTN_MONTHAGE)||' M'),to_char(PTN_YEARAGE)||' Y'))age,  "
   Query += "disbillmast.pt_no,disbillmast.ip_no,disbillmast.dmc_cacr,customer.cu_code,  "
   Query += "Dmc_Copayded_Split,Dmc_Copayded_Insslno "
   Query += "from disbillmast,customer,ipadmiss,schememast where   "
   ' The (+) outer joins keep the bill when it has no customer or the admission has no scheme,
   ' leaving CUC_NAME and scheme null. The join to ipadmiss is inner, so a bill without a matching
   ' admission returns no row.
   Query += "ipadmiss.ip_no = disbillmast.ip_no and customer.cu_code(+) = disbillmast.cu_code and schememast.SC_CODE(+) = ipadmiss.SC_CODE  "
   Query += "and disbillmast.dmc_slno=?  "
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   ' CommandText is set after the parameters are added. OLE DB matches values to markers only at
   ' execution, so this order has no effect.
   MyDataCommand.CommandText = Query
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns every DISRMRENTDETL row of the bill with its category description and tax description.
 ''' taxonnet defaults to 'Y' and RPC_SCHEME to 'N' when null. The TAX outer join keeps rows whose
 ''' tax code is null or unknown, with taxdesc null.
 ''' </summary>
 Public Function FetchRoomRentDetails(ByVal dmcslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = " SELECT DISRMRENTDETL.RM_SLNO, DISRMRENTDETL.RMC_OCCUPBY, DISRMRENTDETL.IP_NO, DISRMRENTDETL.BD_CODE, DISRMRENTDETL.RT_CODE, DISRMRENTDETL.PC_CODE, "
   Query += "DISRMRENTDETL.RDN_AMOUNT, DISRMRENTDETL.RDN_DISPER, DISRMRENTDETL.RDN_DISAMT, DISRMRENTDETL.DMC_SLNO, DISRMRENTDETL.RDN_DAYS,(select PCC_DESC from procategory where procategory.pc_code=DISRMRENTDETL.pc_code) pc_desc, "
   Query += " NVL (RPC_SCHEME, 'N') RPC_SCHEME, NVL (RDN_REFNETAMT, 0) RDN_REFNETAMT, NVL (RDN_REFDAYS, 0) RDN_REFDAYS,NVL(RDN_COPER,0)COPAYPER, "
   Query += " NVL( RDC_TAXCODE , '') taxcode,"
   Query += "  NVL(RDN_TAXPER , 0) taxper,"
   ' Acttax is the stored row tax, or 0 when null. tottax and the CGST and SGST columns with their
   ' CH and CR forms are always literal 0 here, so the table carries them for the caller to fill.
   Query += " Nvl(Rdn_Tottax,0) Acttax,0 tottax , "
   Query += " 0 tottaxch , "
   Query += " 0 tottaxcr, "
   Query += " 0 CGST , "
   Query += " 0 CGSTCH , "
   Query += "  0 CGSTCR , "
   Query += "  0 SGST , "
   Query += "  0 SGSTCH , "
   Query += "  0 SGSTCR  ,  "
   Query += "  DISRMRENTDETL.RDN_TAXSPLITPER splitper , "
   Query += "  NVL(DISRMRENTDETL.RDC_TAXONNET , 'Y') taxonnet , "
   Query += "  NVL( TAX.TXC_DESC , '') taxdesc "
   Query += " FROM DISRMRENTDETL , TAX "
   ' Only DMC_SLNO is bound. A RDC_TAXCODE missing from TAX leaves taxdesc null rather than
   ' dropping the row.
   Query += "WHERE (DISRMRENTDETL.DMC_SLNO = ?) AND  DISRMRENTDETL.RDC_TAXCODE = TAX.TX_CODE(+) "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns the bill's service lines whose SVC_CANCEL is null, ordered by SV_SLNO. PRODESCRIPTION
 ''' and PROGROUP are inner joins, so a service whose PD_CODE or group has no master row is left
 ''' out; TAX is an outer join. Refund fields SVN_REFQTY and SVN_REFNETAMT default to 0 and PDC_HOUR
 ''' to 'N'. Tax totals and splits are literal zeros, and splitper is the stored SVN_TAXSPLITPER.
 ''' </summary>
 Public Function FetchServicesDetails(dmcslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = " SELECT PRODESCRIPTION.PDC_DESC , PATSERVICE.IP_NO ,    PATSERVICE.SVD_DATE ,  PATSERVICE.PD_CODE , PATSERVICE.DO_CODE ,  "
   ' DOCNAME is a scalar subquery, so a service without a matching doctor keeps its row with
   ' DOCNAME null.
   Query += "(select DOC_NAME from doctor where doctor.do_CODE= patservice.DO_CODE) DOCNAME, PATSERVICE.SVN_QTY , PATSERVICE.SVN_RATE , "
   Query += "PATSERVICE.SVC_CANCEL , PATSERVICE.SV_SLNO , PROGROUP.PC_CODE   ,  patservice.dmc_slno  , patservice.svn_disamt, patservice.svn_disper,  "
   ' PC_DESC comes from the group's category through a scalar subquery, and is null when that
   ' category has no procategory row.
   Query += "nvl(RPC_SCHEME,'N') RPC_SCHEME, nvl(IP_COPAYMENT, 0)IP_COPAYMENT, NVL(IP_COPAYMENTPER,0)IP_COPAYMENTPER, INS_SLNO, BD_CODE, RC_CODE,nvl(SVN_REFQTY,0) SVN_REFQTY, (select PCC_DESC from procategory where procategory.PC_CODE=progroup.PC_CODE) PC_DESC, "
   Query += "nvl(SVN_REFNETAMT,0) SVN_REFNETAMT, nvl(PATSERVICE.PDC_HOUR,'N') PDC_HOUR ,"
   Query += "  NVL( PATSERVICE.svc_TAXCODE , '') taxcode ,"
   Query += "  NVL( PATSERVICE.SVC_TAXONNET, 'Y') taxonnet ,"
   Query += "  NVL( PATSERVICE.SVN_TAXPER , 0) taxper ,"
   Query += "  0 tottax ,"
   Query += " 0 tottaxch ,"
   Query += "  0 tottaxcr ,"
   Query += "   0 CGST ,"
   Query += " 0 CGSTCH ,"
   Query += "  0 CGSTCR ,"
   Query += " 0 SGST ,"
   Query += " 0 SGSTCH ,"
   Query += " 0 SGSTCR ,"
   Query += " NVL(PATSERVICE.SVN_TAXSPLITPER , 0) splitper ,"
   Query += " NVL( TAX.TXC_DESC , '' ) taxdesc"
   Query += " FROM PATSERVICE , PRODESCRIPTION , PROGROUP ,TAX  "
   Query += " WHERE PRODESCRIPTION.PD_CODE = PATSERVICE.PD_CODE and PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE AND PATSERVICE.svc_TAXCODE = TAX.TX_CODE(+) and PATSERVICE.SVC_CANCEL is Null  "
   Query += " and patservice.dmc_slno = ? ORDER BY PATSERVICE.SV_SLNO ASC   "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns the same service lines as FetchServicesDetails without the tax columns, but only where
 ''' SVN_REFQTY and SVN_REFNETAMT are both above zero. The WHERE tests the raw columns, so a null in
 ''' either excludes the row even though the select list applies NVL. A row with quantity 2 and net
 ''' amount 0 is also excluded.
 ''' </summary>
 Public Function FetchServicesDetailSearch(dmcslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT PRODESCRIPTION.PDC_DESC , "
   Query += "  PATSERVICE.IP_NO , "
   Query += "  PATSERVICE.SVD_DATE , "
   Query += "  PATSERVICE.PD_CODE , "
   Query += "  PATSERVICE.DO_CODE , "
   Query += "  (SELECT DOC_NAME FROM doctor WHERE doctor.do_CODE= patservice.DO_CODE "
   Query += "  ) DOCNAME, "
   Query += "  PATSERVICE.SVN_QTY , "
   Query += "  PATSERVICE.SVN_RATE , "
   Query += "  PATSERVICE.SVC_CANCEL , "
   Query += "  PATSERVICE.SV_SLNO , "
   Query += "  PROGROUP.PC_CODE , "
   Query += "  patservice.dmc_slno , "
   Query += "  patservice.svn_disamt, "
   Query += "  patservice.svn_disper, "
   Query += "  NVL(RPC_SCHEME,'N') RPC_SCHEME, "
   Query += "  NVL(IP_COPAYMENT, 0)IP_COPAYMENT, "
   ' Unlike FetchServicesDetails, IP_COPAYMENTPER is returned without NVL here, so it can be
   ' DBNull.
   Query += "  IP_COPAYMENTPER, "
   Query += "  INS_SLNO, "
   Query += "  BD_CODE, "
   Query += "  RC_CODE, "
   Query += "  NVL(SVN_REFQTY,0) SVN_REFQTY, "
   Query += "  (SELECT PCC_DESC FROM procategory WHERE procategory.PC_CODE=progroup.PC_CODE "
   Query += "  ) PC_DESC, "
   Query += "  NVL(SVN_REFNETAMT,0) SVN_REFNETAMT, "
   Query += "  NVL(PATSERVICE.PDC_HOUR,'N') PDC_HOUR "
   Query += "FROM PATSERVICE , "
   Query += "  PRODESCRIPTION , "
   Query += "  PROGROUP "
   Query += "WHERE PRODESCRIPTION.PD_CODE = PATSERVICE.PD_CODE "
   Query += "AND PROGROUP.PG_CODE         = PRODESCRIPTION.PG_CODE "
   Query += "AND PATSERVICE.SVC_CANCEL   IS NULL "
   Query += "AND patservice.dmc_slno      = ? "
   Query += "AND SVN_REFQTY               > 0 "
   Query += "AND SVN_REFNETAMT            > 0 "
   Query += "ORDER BY PATSERVICE.SV_SLNO ASC"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns the bill's uncancelled visits ordered by VS_SLNO, each with a fixed TYPE of 'S' and tax
 ''' columns shaped like those of the other Fetch methods. refdiscount totals the discounts already
 ''' recorded in IPREFUNDITEMDETL for each visit.
 ''' </summary>
 Public Function FetchVisitDetails(dmcslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = "  SELECT  PATVISIT.VSC_CANCEL , PATVISIT.VS_SLNO, PATVISIT.IP_NO , PATVISIT.VSD_DATE , PATVISIT.VS_CODE , PATVISIT.DO_CODE ,  "
   Query += " (select DOC_NAME from doctor where doctor.DO_CODE=patvisit.DO_CODE) docname,PATVISIT.VSN_RATE , VISITYPE.VSC_DESC ,     "
   Query += " VISITYPE.VSC_ALIAS, patvisit.dmc_slno, patvisit.us_code,patvisit.ou_code, patvisit.bd_code,PATVISIT.PT_NO,'S' TYPE,nvl(RPC_SCHEME,'N') RPC_SCHEME ,  "
   Query += " nvl(patvisit.VSN_DISAMT,0) VSN_DISAMT, nvl(patvisit.vsn_disper,0) vsn_disper, nvl(vsn_COPAYMENT, 0) vsn_COPAYMENT, nvl(vsn_COPAYMENTPER,0) vsn_COPAYMENTPER, "
   Query += " INS_SLNO, nvl(VSN_REFNETAMT,0) VSN_REFNETAMT, nvl(VSN_REFQTY,0) VSN_REFQTY,"
   Query += "    NVL("
   ' The subquery matches item rows on the same DMC_SLNO and IP_NO whose RIN_MODULESLNO equals the
   ' visit's VS_SLNO, and counts only rows whose RIC_CANCEL is null or 'N'. Example: uncancelled
   ' discounts of 50 and 30 plus a cancelled one of 20 give 80. The NVL calls give 0 when no row
   ' matches.
   Query += " (SELECT NVL(SUM(IPREFUNDITEMDETL.RIN_DISAMT),0)"
   Query += "  FROM IPREFUNDITEMDETL"
   Query += "   WHERE patvisit.DMC_SLNO = IPREFUNDITEMDETL.DMC_SLNO"
   Query += "  AND VS_SLNO                             = RIN_MODULESLNO"
   Query += "  AND patvisit.IP_NO                      =IPREFUNDITEMDETL.ip_no"
   Query += "  AND NVL(IPREFUNDITEMDETL.RIC_CANCEL,'N')='N'"
   Query += "  ),0) refdiscount ,"
   Query += "  NVL(PATVISIT.VSC_TAXCODE,'') taxcode ,"
   Query += "  NVL(PATVISIT.VSN_TAXPER , 0) taxper ,"
   Query += " 0 tottax,"
   Query += "  0 tottaxch ,"
   Query += "  0 tottaxcr ,"
   Query += "  NVL( PATVISIT.VSC_TAXONNET , 'Y') taxonnet ,"
   Query += "  NVL(TAX.TXC_DESC , '') taxdesc,"
   Query += "  0 CGST ,"
   Query += "  0 CGSTCH ,"
   Query += "  0 CGSTCR ,"
   Query += "  0 SGST ,"
   Query += " 0 SGSTCH ,"
   Query += " NVL(PATVISIT.VSN_TAXSPLITPER , 0) splitper, "
   Query += "  0 SGSTCR "
   Query += " FROM PATVISIT ,VISITYPE ,  TAX WHERE VISITYPE.VS_CODE = PATVISIT.VS_CODE  AND PATVISIT.VSC_TAXCODE = TAX.TX_CODE(+) and     "
   ' VISITYPE is an inner join, so a visit whose VS_CODE is not in VISITYPE is not returned. TAX
   ' is outer-joined on VSC_TAXCODE.
   Query += " PATVISIT.VSC_CANCEL is Null and patvisit.dmc_slno = ? ORDER BY PATVISIT.VS_SLNO ASC   "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' A filtered form of FetchVisitDetails without refdiscount and the tax columns. Only visits with
 ''' VSN_REFQTY &gt; 0 and VSN_REFNETAMT &gt; 0 are kept.
 ''' </summary>
 Public Function FetchVisitDetailsSearch(dmcslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT PATVISIT.VSC_CANCEL , "
   Query += "  PATVISIT.VS_SLNO, "
   Query += "  PATVISIT.IP_NO , "
   Query += "  PATVISIT.VSD_DATE , "
   Query += "  PATVISIT.VS_CODE , "
   Query += "  PATVISIT.DO_CODE , "
   Query += "  (SELECT DOC_NAME FROM doctor WHERE doctor.DO_CODE=patvisit.DO_CODE "
   Query += "  ) docname, "
   Query += "  PATVISIT.VSN_RATE , "
   Query += "  VISITYPE.VSC_DESC , "
   Query += "  VISITYPE.VSC_ALIAS, "
   Query += "  patvisit.dmc_slno, "
   Query += "  patvisit.us_code, "
   Query += "  patvisit.ou_code, "
   Query += "  patvisit.bd_code, "
   Query += "  PATVISIT.PT_NO, "
   Query += "  'S' TYPE, "
   Query += "  NVL(RPC_SCHEME,'N') RPC_SCHEME , "
   Query += "  NVL(patvisit.VSN_DISAMT,0) VSN_DISAMT, "
   Query += "  NVL(patvisit.vsn_disper,0) vsn_disper, "
   Query += "  NVL(vsn_COPAYMENT, 0) vsn_COPAYMENT, "
   Query += "  NVL(vsn_COPAYMENTPER,0) vsn_COPAYMENTPER, "
   Query += "  INS_SLNO, "
   Query += "  NVL(VSN_REFNETAMT,0) VSN_REFNETAMT, "
   Query += "  NVL(VSN_REFQTY,0) VSN_REFQTY "
   Query += "FROM PATVISIT , "
   Query += "  VISITYPE "
   Query += "WHERE VISITYPE.VS_CODE   = PATVISIT.VS_CODE "
   Query += "AND PATVISIT.VSC_CANCEL IS NULL "
   Query += "AND patvisit.dmc_slno    = ?  "
   ' These tests compare the raw columns, so a null quantity or net amount excludes the visit even
   ' though the select list shows 0 for it.
   Query += "AND VSN_REFQTY           > 0 "
   Query += "AND VSN_REFNETAMT        > 0 "
   Query += "ORDER BY PATVISIT.VS_SLNO ASC"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Reads IPC_VSCODE from ipparam for mhcode, with its procategory description as VSDESC. The
 ''' scalar subquery returns null when the code has no procategory row. An mhcode without an ipparam
 ''' row gives an empty table.
 ''' </summary>
 Public Function FetchVisitcode(mhcode As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = " SELECT IPC_VSCODE, "
   Query += "       (SELECT PCC_DESC "
   Query += "          FROM procategory "
   Query += "         WHERE procategory.PC_CODE = ipparam.IPC_VSCODE) "
   Query += "          VSDESC "
   Query += "  FROM ipparam "
   Query += " WHERE mh_code = ? "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(mhcode, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Same shape as FetchVisitcode, reading ipc_phcode with its description as PHDESC.
 ''' </summary>
 Public Function FetchPharmcode(mhcode As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = " SELECT ipc_phcode, "
   Query += "       (SELECT PCC_DESC "
   Query += "          FROM procategory "
   Query += "         WHERE procategory.PC_CODE = ipparam.ipc_phcode) "
   Query += "          PHDESC "
   Query += "  FROM ipparam "
   Query += " WHERE mh_code = ? "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(mhcode, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns every pharmacy bill line (pbilldetl) of the pbillmast bills linked to the DMC_SLNO.
 ''' Each row carries the medicine description, bill number and date, a per-unit rate,
 ''' BMN_IPCRNOTEAMT (0 when null) and tax columns. A line whose it_code has no meddesc row is not
 ''' returned, because that join is inner.
 ''' </summary>
 Public Function FetchPharmDetails(dmcslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = " select ITC_DESC, pbilldetl.IT_CODE,ITC_BATCHNO,ITD_EXPDATE,BDN_QTY,BDN_lOOSE,BDN_AMOUNT,BDN_RETQTY, BDN_RETLOS ,ITC_BREAKABLE,RPC_SCHEME,nvl(pbilldetl.BMN_DISAMT,0)BMN_DISAMT,  "
   ' rate depends on itc_mrptype. 'N' uses itn_mrp as is, 'B' divides it by itn_pack and then
   ' itn_strip, and any other value, including null, divides by itn_strip only. Example: mrp 120,
   ' pack 10, strip 2 gives 6 for 'B', 120 for 'N' and 60 otherwise.
   Query += "RPN_COPAYMENTPER, RPN_COPAYMENT,decode(pbilldetl.itc_mrptype,'N',pbilldetl.itn_mrp,'B', pbilldetl.itn_mrp/pbilldetl.itn_pack /pbilldetl.itn_strip, "
   Query += "pbilldetl.itn_mrp / pbilldetl.itn_strip ) rate, nvl(pbilldetl.BMN_DISPER,0)BMN_DISPER,pbilldetl.BMC_SLNO,pbilldetl.ITC_DOCNO, pbilldetl.ITC_DOCTYPE,  "
   Query += "pbilldetl.ITC_SLNO,pbilldetl.itn_strip, pbilldetl.itn_mrp,pbilldetl.itc_mrptype,pbilldetl.itn_pack,pbilldetl.itn_strip,pbilldetl.it_code, "
   Query += "itn_breakqty,ip_no,do_code,ins_slno,pbillmast.bm_no,pbillmast.bmd_date,nvl(BMN_IPCRNOTEAMT,0) BMN_IPCRNOTEAMT, "
   Query += " NVL(PBILLDETL.TX_CODE , '') taxcode , NVL(PBILLDETL.TXN_SALPER , 0) taxper , 0 tottax , 0 tottaxch , 0 tottaxcr ,  nvl( PBILLDETL.BDC_TAXONNET , 'Y')  taxonnet  , nvl(TAX.TXC_DESC , '') taxdesc, "
   Query += " 0 CGST , "
   Query += " 0 CGSTCH , "
   Query += "  0 CGSTCR , "
   Query += "  0 SGST , "
   Query += "  0 SGSTCH , "
   Query += "  0 SGSTCR,    "
   ' splitper is read from BDN_CGSTPER here, whereas the other Fetch methods read a TAXSPLITPER
   ' column.
   Query += "  NVL(pbilldetl.BDN_CGSTPER , 0) splitper    "
   Query += " from pbilldetl,meddesc,pbillmast , TAX "
   ' pbillmast links the lines to the bill through its DMC_SLNO. TAX is outer-joined on
   ' PBILLDETL.TX_CODE, so untaxed lines stay in the result.
   Query += "WHERE pbilldetl.it_code=meddesc.it_code and pbilldetl.bmc_slno = pbillmast.bmc_slno AND PBILLDETL.TX_CODE  = TAX.TX_CODE(+) and pbillmast.DMC_SLNO = ?  "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns the general bill lines (billdetl) of the billmast bills under the DMC_SLNO, with
 ''' procedure and category names, refund quantity and amount, copayment and deduction fields, and
 ''' tax columns. taxonnet is read from billmast, so every line of a bill shares the same value.
 ''' </summary>
 Public Function FetchGenbillDetails(dmcslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = " select billdetl.pdn_qty,billdetl.pdn_rate,billdetl.bmn_disper ,billdetl.bmn_disamt,billdetl.pd_code,billdetl.lb_code, "
   Query += "Nvl(billdetl.bdn_refund,0) refqty ,billdetl.bmc_cnt,billdetl.bmc_patient,billdetl.bmn_netamt,billdetl.bdn_refundamt refamt,billdetl.bmc_slno,billdetl.bmc_coll, "
   Query += "pdc_desc,NVL(billdetl.RPC_SCHEME,'N')RPC_SCHEME,NVL(RPN_COPAYMENTPER,0) RPN_COPAYMENTPER,NVL(RPN_COPAYMENT,0) RPN_COPAYMENT, NVL(BMN_DEDUCT,0)BMN_DEDUCT,NVL(BMN_DEDUCTPER,0)BMN_DEDUCTPER,  billmast.BM_NO,billmast.BMD_DATE,ip_no,BMC_DO_CODE, "
   Query += "progroup.pc_code, (select PCC_DESC from procategory where procategory.PC_CODE=progroup.PC_CODE) PC_DESC,ins_slno,nvl(bmn_ipcrnoteamt,0) bmn_ipcrnoteamt,"
   Query += "            NVL("
   ' refdiscount totals RIN_DISCOUNT from uncancelled IPREFUNDMAST and IPREFUNDDETL rows of the
   ' same DMC_SLNO, grouped by category rather than by line. If two lines share category X and the
   ' refund details record 40 for X, both rows show 40.
   Query += "  (SELECT NVL(SUM(IPREFUNDDETL.RIN_DISCOUNT),0)"
   Query += "           FROM IPREFUNDMAST,"
   Query += "             IPREFUNDDETL "
   Query += "           WHERE billmast.DMC_SLNO = IPREFUNDMAST.DMC_SLNO"
   Query += "  AND IPREFUNDMAST.RIC_SLNO           = IPREFUNDDETL.RIC_SLNO"
   Query += " AND IPREFUNDDETL.pc_code            = PROGROUP.pc_code"
   Query += "  AND NVL(IPREFUNDMAST.RIC_CANCEL,'N')='N'"
   Query += " ),0) refdiscount ,"
   Query += "  NVL( BILLDETL.BDC_TAXCODE , '') taxcode ,"
   Query += "  NVL( BILLDETL.BDN_TAXPER , 0) taxper ,"
   Query += "  0 tottax ,"
   Query += "  0 tottaxch ,"
   Query += "  0 tottaxcr ,"
   Query += "  NVL(billmast.bmc_taxonnet , 'Y') taxonnet ,"
   Query += " NVL( tax.txc_desc , '') taxdesc , "
   Query += " 0 CGST , "
   Query += " 0 CGSTCH , "
   Query += "  0 CGSTCR , "
   Query += "  0 SGST , "
   Query += "  0 SGSTCH , "
   Query += "  0 SGSTCR ,   "
   Query += " NVL( BILLDETL.BDN_TAXSPLITPER , 0 ) splitper    "
   Query += " from billmast,billdetl, prodescription,progroup ,  TAX where progroup.pg_code = prodescription.pg_code AND BILLDETL.BDC_TAXCODE   = tax.tx_code(+)  "
   ' billmast.dmc_slno ties the bills to the DMC_SLNO. A line appears only if its pd_code has a
   ' prodescription row whose group exists in progroup.
   Query += "and prodescription.pd_code = billdetl.pd_code and billdetl.bmc_slno = billmast.bmc_slno and  billmast.dmc_slno = ?  "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Flattens one bill's surgeries into rows tagged by Sr_Fee. 'OP' carries Srn_Operation under
 ''' ipparam's Ipc_Oper category, 'TH' carries Srn_Theater under Ipc_Ther, and 'DT' gives one row
 ''' per PATSURDETL line. A surgery with three PATSURDETL lines yields one OP row, one TH row and up
 ''' to three DT rows. The first two branches keep only surgeries whose Src_Cancel is null; the DT
 ''' branch returns Patsurdetl.Src_Cancel as Cancl for the caller to test.
 ''' </summary>
 Public Function FetchSurgeryDetailstop(dmcslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   ' The outer SELECT fixes the column list, so all three UNION ALL branches must keep the same
   ' number and order of columns. Every branch needs a matching Doctor row for the surgery. The OP
   ' and TH branches also need ipparam to have a row for the session HoCode whose category exists
   ' in Procategory. The DT branch takes its tax code from Patsurgeryresourcesdetl, and DISTINCT
   ' collapses identical rows that the join repeats.
   Query = "Select Srslno,Sr_Fee,Srddate,Rccode,Srcode,Srcdesc, Pccode,Pccdesc,Amt,Docode,Docname,Cancl,Dis,Rpcscheme, " & _
           "Copayer,Copayment,Refund,Taxcode,Taxper,Tottax,Tottaxch,Tottaxcr, " & _
           "Taxonnet,Taxdesc,Cgst,Cgstch, " & _
           "Cgstcr,Sgst,Sgstch,Sgstcr,Splitper From( " & _
           "Select Patsurgery.Sr_Slno Srslno,'OP' Sr_Fee,Patsurgery.Srd_Date Srddate, " & _
           "Patsurgery.Rc_Code Rccode,Patsurgery.Sr_Code Srcode,Surmast.Src_Desc Srcdesc, " & _
           "Ipc_Oper Pccode,Procategory.Pcc_Desc Pccdesc,Nvl(Srn_Operation,0) Amt, " & _
           "Patsurgery.Src_Chdocode Docode,Doctor.Doc_Name Docname,Patsurgery.Src_Cancel Cancl, " & _
           "Nvl(Srn_Operdis,0) Dis,Srn_Operscheme Rpcscheme,Srn_Opercopayper Copayer, " & _
           "Srn_Opercopayamt Copayment,Nvl(Srn_Operationref,0) Refund,Src_Opertaxcode Taxcode, " & _
           "Nvl(Srn_Opertaxper,0) Taxper,0 Tottax,0 Tottaxch,0 Tottaxcr,Nvl(Src_Taxonnet,'Y') Taxonnet, " & _
           "Nvl( Tax.Txc_Desc, '') Taxdesc,0 Cgst,0 Cgstch,0 Cgstcr,0 Sgst,0 Sgstch,0 Sgstcr, " & _
           "Nvl(Srn_Opertaxsplitper,0) Splitper " & _
           "From Patsurgery,Surmast,Doctor,Ipparam,Procategory,Tax " & _
           "Where Patsurgery.Src_Cancel Is Null " & _
           "And Patsurgery.Sr_Code         = Surmast.Sr_Code " & _
           "And Doctor.Do_Code             = Patsurgery.Src_Chdocode " & _
           "And Ipparam.Ipc_Oper           = Procategory.Pc_Code " & _
           "And Patsurgery.Src_Opertaxcode = Tax.Tx_Code(+) " & _
           "And Ipparam.Mh_Code            = ? " & _
           "And Patsurgery.Dmc_Slno        = ? " & _
           "Union All " & _
           "Select Patsurgery.Sr_Slno Srslno,'TH' Sr_Fee,Patsurgery.Srd_Date Srddate, " & _
           "Patsurgery.Rc_Code Rccode,Patsurgery.Sr_Code Srcode,Surmast.Src_Desc Srcdesc, " & _
           "Ipc_Ther Pccode,Procategory.Pcc_Desc Pccdesc,Nvl(Srn_Theater,0) Amt, " & _
           "Patsurgery.Src_Chdocode Docode,Doctor.Doc_Name Docname,Patsurgery.Src_Cancel Cancl, " & _
           "Nvl(Srn_Theardis,0) Dis,Srn_Therscheme Rpcscheme,Srn_Thercopayper Copayer, " & _
           "Srn_Thercopayamt Copayment,Nvl(Srn_Theaterref,0) Refund,Src_Theattaxcode Taxcode, " & _
           "Nvl(Srn_Theattaxper,0) Taxper,0 Tottax,0 Tottaxch,0 Tottaxcr,Nvl(Src_Taxonnet,'Y') Taxonnet, " & _
           "Nvl( Tax.Txc_Desc, '') Taxdesc,0 Cgst,0 Cgstch,0 Cgstcr,0 Sgst,0 Sgstch,0 Sgstcr, " & _
           "Nvl(Srn_Theattaxsplitper,0) Splitper " & _
           "From Patsurgery,Surmast,Doctor,Ipparam,Procategory,Tax " & _
           "Where Patsurgery.Src_Cancel Is Null " & _
           "And Patsurgery.Sr_Code         = Surmast.Sr_Code " & _
           "And Doctor.Do_Code             = Patsurgery.Src_Chdocode " & _
           "And Ipparam.Ipc_Ther           = Procategory.Pc_Code " & _
           "And Patsurgery.Src_Theattaxcode = Tax.Tx_Code(+) " & _
           "And Ipparam.Mh_Code            = ? " & _
           "And Patsurgery.Dmc_Slno        = ? " & _
           "Union All " & _
           "Select Distinct Patsurdetl.Sr_Slno Srslno,'DT' Sr_Fee,Patsurdetl.Srd_Date Srddate, " & _
           "Patsurdetl.Pc_Code Rccode,Patsurgery.Sr_Code Srcode,''Srcdesc,Procategory.Pc_Code Pccode, " & _
           "Procategory.Pcc_Desc Pccdesc,Patsurdetl.Srn_Amount Amt,Doctor.Do_Code Docode, " & _
           "Doctor.Doc_Name Docname,Patsurdetl.Src_Cancel Cancl,Patsurdetl.Srn_Discount Dis, " & _
           "Nvl(Rpc_Scheme,'N') Rpcscheme,Rpn_Copaymentper Copayer,Rpn_Copayment Copayment, " & _
           "Nvl(Srn_Refund,0) Refund,Src_Taxcode Taxcode,Nvl(SRN_TAXPER,0) Taxper, " & _
           "0 Tottax,0 Tottaxch,0 Tottaxcr,Nvl(Src_Taxonnet,'Y') Taxonnet, " & _
           "Nvl( Tax.Txc_Desc, '') Taxdesc,0 Cgst,0 Cgstch,0 Cgstcr,0 Sgst,0 Sgstch,0 Sgstcr, " & _
           "Nvl(SRN_TAXSPLITPER,0) Splitper " & _
           "From Patsurdetl,Procategory,Patsurgery,Doctor,Patsurgeryresourcesdetl,Tax " & _
           "Where Patsurdetl.Sr_Slno = Patsurgery.Sr_Slno " & _
           "And Doctor.Do_Code       = Patsurgery.Src_Chdocode " & _
           "And Patsurdetl.Sr_Slno   = Patsurgery.Sr_Slno " & _
           "And Procategory.Pc_Code  = Patsurdetl.Pc_Code " & _
           "And Patsurdetl.Sr_Slno   = Patsurgeryresourcesdetl.Sr_Slno " & _
           "And Patsurgeryresourcesdetl.Src_Taxcode = Tax.Tx_Code(+) " & _
           "And Patsurgery.Dmc_Slno  = ? " & _
           ")"

   ' Five markers are bound in text order: Mh_Code and Dmc_Slno for the OP branch, the same pair
   ' for the TH branch, then Dmc_Slno for the DT branch. Any change to a branch's markers requires
   ' the same change to this list.
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   MyDataCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Totals RIN_NETAMT of the IPREFUNDITEMDETL rows for one DMC_SLNO, matched by PD_CODE when PDCODE
 ''' is given and by PC_CODE otherwise. NVL makes the sum 0 when nothing matches.
 ''' </summary>
 Public Function FetchSurgeryRATEDetailstop(ByVal PCCODE As String, ByVal dmcslno As String, Optional ByVal PDCODE As String = "") As Double
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim Query As String = ""
  Dim RefAmount As Double
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT NVL(SUM( iprefunditemdetl.RIN_NETAMT),0) "
   Query += "FROM iprefunditemdetl "
   ' The code marker is bound inside the branch, before the DMC_SLNO marker, which matches their
   ' order in the text. An empty PDCODE, the default, selects the PC_CODE form.
   If PDCODE <> "" Then
    Query += "WHERE iprefunditemdetl.PD_CODE = ? "
    MyDataCommand.Parameters.AddWithValue("?", If(PDCODE, ""))
   Else
    Query += "WHERE iprefunditemdetl.PC_CODE = ? "
    MyDataCommand.Parameters.AddWithValue("?", If(PCCODE, ""))
   End If
   ' RIC_CANCEL <> 'C' counts rows that savetomaster wrote with 'N' and drops rows that Billcancel
   ' marked 'C'. A null RIC_CANCEL also fails this comparison in SQL, so such rows are not
   ' counted.
   Query += "AND iprefunditemdetl.RIC_CANCEL  <> 'C'"
   Query += "AND iprefunditemdetl.DMC_SLNO  = ?"
   MyDataCommand.Parameters.AddWithValue("?", If(dmcslno, ""))
   MyDataCommand.CommandText = Query
   ' ExecuteScalar returns an Object that is converted implicitly to Double; NVL ensures it is a
   ' number rather than DBNull.
   RefAmount = MyDataCommand.ExecuteScalar
   MyConnection.Close()
   Return RefAmount
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   ' On failure the method logs and returns 0, the same value it returns when no rows match.
   Return 0
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns the PATSUROTHER lines of one surgery, keyed by its SR_SLNO rather than by a bill,
 ''' ordered by category description and then procedure description. A line appears only if its
 ''' PD_CODE resolves through prodescription, progroup and procategory.
 ''' </summary>
 Public Function FetchSurgeryDetailsBottom(srslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT PATSUROTHER.SR_SLNO,patsurgery.sr_code srcode, "
   Query += "  PATSUROTHER.SRD_DATE, "
   Query += "  PATSUROTHER.PD_CODE, "
   Query += "  PATSUROTHER.SRN_QTY, "
   Query += "  PATSUROTHER.SRN_rate, "
   Query += "  PATSUROTHER.PDN_AMOUNT, "
   Query += "  PATSUROTHER.SRN_discount, "
   Query += "  procategory.pcc_Desc, "
   Query += "  procategory.pc_code, "
   Query += "  prodescription.pdc_desc, "
   Query += "  NVL(RPC_SCHEME,'N') RPC_SCHEME, "
   Query += "  RPN_COPAYMENTPER, "
   Query += "  RPN_COPAYMENT, "
   Query += "  NVL(EQUIPMENT,'N') EQUIPMENT, "
   Query += "  NVL(patsurother.PDC_HOUR,'N')PDC_HOUR , "
   Query += "  NVL(PDN_HOURRATE,0)PDN_HOURRATE, "
   Query += "  NVL(SON_REFUND,0) SON_REFUND, "
   Query += "   nvl(PATSUROTHER.PSC_TAXCODE,'') taxcode, "
   Query += " nvl(PATSUROTHER.PSN_TAXPER,0) taxper, "
   Query += " 0 tottax, "
   Query += " 0 tottaxch, "
   Query += "  0 tottaxcr, "
   ' taxonnet and splitper come from the parent PATSURGERY row, splitper being its theater split
   ' percent, so every line of a surgery shares them. taxdesc has no NVL and is null for lines
   ' without a tax code.
   Query += " NVL(PATSURGERY.SRC_TAXONNET,'Y') taxonnet, "
   Query += " tax.txc_desc taxdesc , "
   Query += " 0 CGST , "
   Query += " 0 CGSTCH , "
   Query += "  0 CGSTCR , "
   Query += "  0 SGST , "
   Query += "  0 SGSTCH , "
   Query += "  0 SGSTCR ,   "
   Query += " NVL( PATSURGERY.SRN_THEATTAXSPLITPER , 0)  splitper   "
   Query += "FROM patsurother, "
   Query += " patsurgery,"
   Query += "  prodescription, "
   Query += "  progroup, "
   Query += "  procategory , TAX "
   Query += "WHERE patsurother.pd_code  = prodescription.pd_code "
   Query += "AND patsurother.sr_slno  = patsurgery.sr_slno"
   Query += " AND prodescription.pg_Code = progroup.pg_Code "
   Query += "AND progroup.pc_code       = procategory.pc_Code "
   Query += "AND patsurother.PSC_TAXCODE       = tax.tx_code(+) "
   ' SR_SLNO is the only bound value.
   Query += "AND patsurother.SR_SLNO    = ? "
   Query += "ORDER BY procategory.pcc_Desc, "
   Query += "  prodescription.pdc_desc"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(srslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns every ipparam column for mhcode, so any column change in that table changes the shape
 ''' of this result.
 ''' </summary>
 Public Function Getparamsettings(ByVal mhcode As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = " select * from ipparam where mh_code=? "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(mhcode, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Lists the active discount authorities (DAC_STATUS 'Y') as code and description, sorted by
 ''' description.
 ''' </summary>
 Public Function GetDiscountAuthority() As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT DISCOUNTAUTHORITY.DA_CODE, "
   Query += "  DISCOUNTAUTHORITY.DAC_DESC "
   Query += "FROM DISCOUNTAUTHORITY "
   Query += "WHERE DISCOUNTAUTHORITY.DAC_STATUS = 'Y' "
   Query += "ORDER BY DISCOUNTAUTHORITY.DAC_DESC ASC"
   MyDataCommand.CommandText = Query
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Lists the active insurers (INC_STATUS 'Y') as code and description, sorted by description.
 ''' </summary>
 Public Function GetInsurance() As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = "SELECT in_CODE, inC_DESC FROM INSURANCEMASTER where INC_STATUS='Y' order by inC_DESC ASC"
   MyDataCommand.CommandText = Query
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Lists the active customers (CUC_STATUS 'Y') with name and alias, sorted by name.
 ''' </summary>
 Public Function GetCustomer() As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = "SELECT  CU_CODE , CUC_NAME, CUC_ALIAS FROM CUSTOMER  WHERE CUC_STATUS = 'Y' ORDER BY CUC_NAME ASC"
   MyDataCommand.CommandText = Query
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Lists credit notes joined to their bill, admission, salutation and optional insurance for the
 ''' session HoCode, narrowed by whatever condition text Filter supplies. The insurance joins are
 ''' outer, so uninsured admissions appear with Insurance null. The salutation join is inner, so an
 ''' admission whose Sa_Code has no match is dropped.
 ''' </summary>
 Public Function SearchData(Filter As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "Select To_Char(Iprefundmast.Rid_Date,'dd/MM/yyyy') Rid_Date, "
   Query += "To_Char(Disbillmast.Dmd_Date,'dd/MM/yyyy') Dmd_Date, "
   Query += "Iprefundmast.Ri_No, "
   Query += "Disbillmast.Dm_No, "
   Query += "Iprefundmast.Ric_Cacr, "
   Query += "Disbillmast.Pt_No, "
   ' Initcap capitalizes the first letter of each word and lowers the rest, and '.' starts a new
   ' word. Alias 'MR' and name 'ABC DEF' give 'Mr.Abc Def'.
   Query += "Initcap( Salutation.Sac_Alias || '.' || Ipadmiss.Ptc_Ptname) Ptc_Ptname, "
   Query += "Ipadmiss.Ins_Slno, "
   Query += "Insurancemaster.Inc_Desc Insurance, "
   Query += "Iprefundmast.Ric_Slno, "
   Query += "Ric_Cancel "
   Query += "From Iprefundmast, "
   Query += "Ipadmiss, "
   Query += "Disbillmast, "
   Query += "Salutation, "
   Query += "Insurancemaster, "
   Query += "Patinsurance "
   Query += "Where Ipadmiss.Ip_No = Disbillmast.Ip_No "
   Query += "And Salutation.Sa_Code = Ipadmiss.Sa_Code "
   Query += "And Insurancemaster.In_Code(+) = Patinsurance.In_Code "
   Query += "And Patinsurance.Ins_Slno(+) = Ipadmiss.Ins_Slno "
   Query += "And Disbillmast.Dmc_Slno = Iprefundmast.Dmc_Slno "
   Query += "And Disbillmast.Mh_Code = ? "
   ' Filter is appended to the SQL text after the Mh_Code condition, so it must begin with a space
   ' and AND and be complete SQL. Only the HoCode marker is bound, so Filter cannot contain '?'
   ' markers. An empty Filter returns every joined credit note for the HoCode.
   Query += Filter
   MyDataCommand.CommandText = Query
   ' The only bound value is the session HoCode, converted to "" when the entry is missing.
   MyDataCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Lists the non-cancelled bills whose admission's insurance has in_code = inscode, newest first.
 ''' DMD_DATE shows Dmd_Prepareddt when the bill date is null.
 ''' </summary>
 Public Function SearchInsuranceData(Filter As String, ByVal inscode As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   ' The ORDER BY uses the raw Dmd_Date rather than this fallback, and Oracle places nulls first
   ' in a descending sort, so bills without a date lead the list.
   Query = " SELECT nvl(disbillmast.DMD_DATE,disbillmast.Dmd_Prepareddt) DMD_DATE, "
   Query += "       disbillmast.DM_NO, "
   Query += "       disbillmast.DMC_CACR, "
   Query += "       disbillmast.PT_NO, "
   Query += "       INITCAP (IPADMISS.PTC_PTNAME) PTC_PTNAME, "
   Query += "       IPADMISS.ins_slno, "
   Query += "        INSURANCEMASTER.INC_DESC insurance, "
   Query += "       disbillmast.dmc_slno, disbillmast.DMC_CANCEL,Disbillmast.Ip_No "
   Query += "  FROM IPADMISS, disbillmast, patinsurance,INSURANCEMASTER "
   Query += " WHERE     patinsurance.in_code = ? "
   Query += "       AND patinsurance.ins_slno = IPADMISS.ins_slno "
   Query += "       AND patinsurance.IN_CODE =   INSURANCEMASTER.IN_CODE "
   Query += "       AND (IPADMISS.ip_no = disbillmast.ip_no) "
   Query += "       AND NVL (DMC_CANCEL, 'N') = 'N' "
   ' Filter sits between the WHERE conditions and ORDER BY, so it may only add AND conditions. The
   ' single bound value is inscode.
   Query += Filter
   Query += " Order By Disbillmast.Dmd_Date Desc,Disbillmast.Dm_No Desc"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(inscode, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Saves one credit note in a single transaction: an IPREFUNDMAST row from objmast, then an
 ''' IPREFUNDDETL row for each entry of detailList, then an IPREFUNDITEMDETL row for each entry of
 ''' itemdetailList. It returns "saved" after the commit; any exception rolls back everything and
 ''' returns "failed". Empty lists still save the master row.
 ''' </summary>
 Public Function savetomaster(ByVal objmast As IPCreditNoteDto) As String
  Dim MyAppSettings As New AppSettings
  Dim objclassfuncs As New ClassDbFunctions
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  ' Stays unassigned until BeginTransaction runs. If opening the connection fails it remains
  ' Nothing, and the Catch then skips the rollback.
  Dim MyTransaction As OleDbTransaction
  Dim Query As String = ""
  Dim result As String
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   ' The transaction must be assigned to the command before any execution. OleDbCommand refuses to
   ' run on a connection with a pending local transaction when its Transaction property is not
   ' set.
   MyTransaction = MyConnection.BeginTransaction
   MyDataCommand.Transaction = MyTransaction
   Query = " INSERT INTO ""IPREFUNDMAST"" (""RIC_SLNO"", "
   Query += "                            ""RI_NO"", "
   Query += "                            ""RIC_CACR"", "
   Query += "                            ""RID_DATE"", "
   Query += "                            ""CN_CODE"", "
   Query += "                            ""DMC_SLNO"", "
   Query += "                            ""RIC_CANCEL"", "
   Query += "                            ""RIN_ROOM"", "
   Query += "                            ""RIN_NURSING"", "
   Query += "                            ""RIN_SERVICE"", "
   Query += "                            ""RIN_VISIT"", "
   Query += "                            ""RIN_SURGERY"", "
   Query += "                            ""RIN_BILL"", "
   Query += "                            ""RIN_PHARMACY"", "
   Query += "                            ""RIN_ROOMDIS"", "
   Query += "                            ""RIN_NURSINGDIS"", "
   Query += "                            ""RIN_SERVICEDIS"", "
   Query += "                            ""RIN_VISITDIS"", "
   Query += "                            ""RIN_SURGERYDIS"", "
   Query += "                            ""RIN_BILLDIS"", "
   Query += "                            ""RIN_PHARMACYDIS"", "
   Query += "                            ""RIN_GROSS"", "
   Query += "                            ""RIN_DISCOUNT"", "
   Query += "                            ""RIN_NETAMT"", "
   Query += "                            ""RIN_TOTCOPAYMENT"", "
   Query += "                            ""RIN_PTPAYABLE"", "
   Query += "                            ""RIN_CREDIT"", "
   Query += "                            ""RIN_CASH"", "
   Query += "                            ""RIN_CHEQUE"", "
   Query += "                            ""RIN_CARD"", "
   Query += "                            ""RIC_CHQNO"", "
   Query += "                            ""RID_CHQDATE"", "
   Query += "                            ""RIC_ACCNO"", "
   Query += "                            ""RIC_BANKNAME"", "
   Query += "                            ""RIC_CARDNO"", "
   Query += "                            ""RIC_CARDNAME"", "
   Query += "                            ""RID_EXPDATE"", "
   Query += "                            ""RIC_CCAUTHCODE"", "
   Query += "                            ""RIC_REMARKS"", "
   Query += "                            ""RIC_FINYEAR"", "
   Query += "                            ""US_CODE"", "
   Query += "                            ""IP_NO"", "
   Query += "                            ""PT_NO"", "
   Query += "                            ""RIN_NONINSURED"", "
   Query += "                            ""RIN_ROUND"", "
   Query += "                            ""CU_CODE"", "
   Query += "                            ""RIN_TOTTAX"", "
   Query += "                            ""RIN_TOTTAXCH"", "
   Query += "                            ""RIN_TOTTAXCR"", "
   Query += "                            ""RIN_TAXSPLIT1"", "
   Query += "                            ""RIN_TAXSPLIT1CH"", "
   Query += "                            ""RIN_TAXSPLIT1CR"", "
   Query += "                            ""RIN_TAXSPLIT2"", "
   Query += "                            ""RIN_TAXSPLIT2CH"", "
   Query += "                            ""RIN_TAXSPLIT2CR"", "
   Query += "                            ""RIC_COPAYDED_CUCODE"", "
   Query += "                            ""RIN_COPAYDED_CREDIT"", "
   Query += "                            ""RIC_COPAYDED_SPLIT"", "
   Query += "                            ""BKC_CODE"", "
   Query += "                            ""SW_CODE"", "
   Query += "                            ""MH_CODE"") "
   Query += "     VALUES (?, "
   Query += "             ?, "
   Query += "             ?, "
   ' Dates are sent as text and parsed by to_date with 'dd/MM/yyyy hh24:mi:ss'. GetDateString is
   ' called with the matching .NET pattern "dd/MM/yyyy HH:mm:ss", where HH is the 24-hour form
   ' that pairs with hh24. Changing one format without the other breaks parsing.
   Query += "             to_date(?,'dd/MM/yyyy hh24:mi:ss'), "
   Query += "             ?, "
   Query += "             ?, "
   ' RIC_CANCEL is written as NULL in the master but as 'N' in both detail tables.
   ' SearchCreditNote shows the master's null as the text 'NULL', and Billcancel later sets all
   ' three tables to 'C'.
   Query += "             NULL, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             to_date(?,'dd/MM/yyyy hh24:mi:ss'), "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             to_date(?,'dd/MM/yyyy hh24:mi:ss'), "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?) "
   MyDataCommand.CommandText = Query
   ' Sixty values are bound for the sixty markers (sixty-one columns less the literal NULL), in
   ' column order. If(..., "") sends an empty string wherever a field is Nothing.
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_SLNO, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RI_NO, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_CACR, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objclassfuncs.GetDateString(objmast.RID_DATE, "dd/MM/yyyy HH:mm:ss"), ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.CN_CODE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.DMC_SLNO, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_ROOM, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_NURSING, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_SERVICE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_VISIT, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_SURGERY, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_BILL, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_PHARMACY, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_ROOMDIS, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_NURSINGDIS, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_SERVICEDIS, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_VISITDIS, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_SURGERYDIS, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_BILLDIS, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_PHARMACYDIS, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_GROSS, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_DISCOUNT, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_NETAMT, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_TOTCOPAYMENT, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_PTPAYABLE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_CREDIT, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_CASH, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_CHEQUE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_CARD, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_CHQNO, ""))
   ' RID_CHQDATE and RID_EXPDATE go through GetDateString with the same pattern as RID_DATE, to
   ' match their to_date markers.
   MyDataCommand.Parameters.AddWithValue("?", If(objclassfuncs.GetDateString(objmast.RID_CHQDATE, "dd/MM/yyyy HH:mm:ss"), ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_ACCNO, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_BANKNAME, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_CARDNO, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_CARDNAME, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objclassfuncs.GetDateString(objmast.RID_EXPDATE, "dd/MM/yyyy HH:mm:ss"), ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_CCAUTHCODE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_REMARKS, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_FINYEAR, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.US_CODE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.IP_NO, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.PT_NO, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_NONINSURED, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_ROUND, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.CU_CODE, ""))
   ' objmast's TOTTAX, CGST and SGST fields, each followed by its CH and CR forms, fill
   ' RIN_TOTTAX, RIN_TAXSPLIT1 and RIN_TAXSPLIT2 with their CH and CR columns, in that order.
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.TOTTAX, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.TOTTAXCH, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.TOTTAXCR, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.CGST, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.CGSTCH, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.CGSTCR, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.SGST, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.SGSTCH, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.SGSTCR, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_COPAYDED_CUCODE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIN_COPAYDED_CREDIT, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.RIC_COPAYDED_SPLIT, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.BKC_CODE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.SW_CODE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(objmast.MH_CODE, ""))
   MyDataCommand.ExecuteNonQuery()
   ' Each detail row takes RIC_SLNO and its other keys from its own objdto, not from objmast, so
   ' the caller must set them to the master's values. The date, however, always comes from
   ' objmast.RID_DATE.
   For Each objdto As IPCreditNoteroomdetlDto In objmast.detailList()
    Query = " INSERT INTO ""IPREFUNDDETL"" (""RIC_SLNO"", "
    Query += "                            ""PC_CODE"", "
    Query += "                            ""RIC_CACR"", "
    Query += "                            ""RID_DATE"", "
    Query += "                            ""RIC_CANCEL"", "
    Query += "                            ""RIN_ROOM"", "
    Query += "                            ""RIN_NURSING"", "
    Query += "                            ""RIN_SERVICE"", "
    Query += "                            ""RIN_VISIT"", "
    Query += "                            ""RIN_SURGERY"", "
    Query += "                            ""RIN_BILL"", "
    Query += "                            ""RIN_PHARMACY"", "
    Query += "                            ""RIN_ROOMDIS"", "
    Query += "                            ""RIN_NURSINGDIS"", "
    Query += "                            ""RIN_SERVICEDIS"", "
    Query += "                            ""RIN_VISITDIS"", "
    Query += "                            ""RIN_SURGERYDIS"", "
    Query += "                            ""RIN_BILLDIS"", "
    Query += "                            ""RIN_PHARMACYDIS"", "
    Query += "                            ""RIN_GROSS"", "
    Query += "                            ""RIN_DISCOUNT"", "
    Query += "                            ""RIN_NETAMT"", "
    Query += "                            ""RIN_NONINSURED"", "
    Query += "                            ""RIN_TOTCOPAYMENT"", "
    Query += "                            ""RIN_PTPAYABLE"", "
    Query += "                            ""RIN_CREDIT"", "
    Query += "                            ""RIN_TOTTAX"", "
    Query += "                            ""RIN_TOTTAXCH"", "
    Query += "                            ""RIN_TOTTAXCR"", "
    Query += "                            ""RIN_TAXSPLIT1"", "
    Query += "                            ""RIN_TAXSPLIT1CH"", "
    Query += "                            ""RIN_TAXSPLIT1CR"", "
    Query += "                            ""RIN_TAXSPLIT2"", "
    Query += "                            ""RIN_TAXSPLIT2CH"", "
    Query += "                            ""RIN_TAXSPLIT2CR"", "
    Query += "                            ""MH_CODE"") "
    Query += "     VALUES (?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             to_date(?,'dd/MM/yyyy hh24:mi:ss'), "
    Query += "             'N', "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "            ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "            ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "            ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?) "
    MyDataCommand.CommandText = Query
    ' The command still holds the previous insert's parameters, so they are cleared before each
    ' row is bound; without this the values would pile up across rows.
    MyDataCommand.Parameters.Clear()
    ' Thirty-five values are bound for the thirty-five markers (thirty-six columns less the
    ' literal 'N' for RIC_CANCEL). RIN_CGST and RIN_SGST, with their CH and CR forms, fill
    ' RIN_TAXSPLIT1 and RIN_TAXSPLIT2.
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIC_SLNO, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.PC_CODE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIC_CACR, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objclassfuncs.GetDateString(objmast.RID_DATE, "dd/MM/yyyy HH:mm:ss"), ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_ROOM, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_NURSING, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_SERVICE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_VISIT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_SURGERY, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_BILL, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_PHARMACY, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_ROOMDIS, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_NURSINGDIS, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_SERVICEDIS, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_VISITDIS, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_SURGERYDIS, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_BILLDIS, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_PHARMACYDIS, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_GROSS, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_DISCOUNT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_NETAMT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_NONINSURED, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_TOTCOPAYMENT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_PTPAYABLE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_CREDIT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_TOTTAX, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_TOTTAXCH, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_TOTTAXCR, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_CGST, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_CGSTCH, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_CGSTCR, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_SGST, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_SGSTCH, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.RIN_SGSTCR, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto.MH_CODE, ""))
    MyDataCommand.ExecuteNonQuery()
   Next
   ' Item rows also carry their own RIC_SLNO, RI_NO and DMC_SLNO. RIC_TYPE and RIN_MODULESLNO
   ' decide which searchload method reads them back: 'ROM', 'SVR', 'IPV', 'SUG', 'BIL' and 'PHY'
   ' each join RIN_MODULESLNO to a different source table.
   For Each objdto2 As IPCreditNoteroomitemdetlDto In objmast.itemdetailList()
    Query = " INSERT INTO ""IPREFUNDITEMDETL"" (""RIC_SLNO"", "
    Query += "                                ""RIN_SL"", "
    Query += "                                ""RI_NO"", "
    Query += "                                ""RIC_CACR"", "
    Query += "                                ""DMC_SLNO"", "
    Query += "                                ""IP_NO"", "
    Query += "                                ""RIC_TYPE"", "
    Query += "                                ""RID_DATE"", "
    Query += "                                ""OU_CODE"", "
    Query += "                                ""CN_CODE"", "
    Query += "                                ""PC_CODE"", "
    Query += "                                ""RIN_MODULESLNO"", "
    Query += "                                ""RIN_UNIT"", "
    Query += "                                ""RIN_QTY"", "
    Query += "                                ""RID_ACTUALRATE"", "
    Query += "                                ""RIN_RATE"", "
    Query += "                                ""RIN_GROSS"", "
    Query += "                                ""RIN_DISPER"", "
    Query += "                                ""RIN_DISAMT"", "
    Query += "                                ""RIN_NETAMT"", "
    Query += "                                ""RIC_HOUR"", "
    Query += "                                ""RMC_OCCUPBY"", "
    Query += "                                ""RT_CODE"", "
    Query += "                                ""DO_CODE"", "
    Query += "                                ""RIN_COPAYMENTPER"", "
    Query += "                                ""RIN_COPAYMENT"", "
    Query += "                                ""RIN_PTPAYABLE"", "
    Query += "                                ""RIN_CREDIT"", "
    Query += "                                ""RIC_SCHEME"", "
    Query += "                                ""INS_SLNO"", "
    Query += "                                ""RIC_CANCEL"", "
    Query += "                                ""US_CODE"", "
    Query += "                                ""PD_CODE"", "
    Query += "                                ""ITC_DOCNO"", "
    Query += "                                ""ITC_DOCTYPE"", "
    Query += "                                 ""SR_FEE"","
    Query += "                                ""BMC_CNT"", "
    Query += "                                ""VS_CODE"", "
    Query += "                                ""SR_CODE"", "
    Query += "                                ""RIC_TAXCODE"", "
    Query += "                                ""RIN_TAXPER"", "
    Query += "                                ""RIN_TOTTAX"", "
    Query += "                                ""RIN_TOTTAXCH"", "
    Query += "                                ""RIN_TOTTAXCR"", "
    Query += "                                ""RIN_TAXSPLIT1"", "
    Query += "                                ""RIN_TAXSPLIT1CH"", "
    Query += "                                ""RIN_TAXSPLIT1CR"", "
    Query += "                                ""RIN_TAXSPLIT2"", "
    Query += "                                ""RIN_TAXSPLIT2CH"", "
    Query += "                                ""RIN_TAXSPLIT2CR"", "
    Query += "                                ""RIN_TAXSPLITPER"", "
    Query += "                            ""RIC_MHCODE"") "
    Query += "     VALUES (?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             to_date(?,'dd/MM/yyyy hh24:mi:ss'), "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             'N', "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "             ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "              ?, "
    Query += "             ?) "
    MyDataCommand.CommandText = Query
    MyDataCommand.Parameters.Clear()
    ' Fifty-one values are bound for the fifty-one markers (fifty-two columns less the literal
    ' 'N'). RIN_TAXCODE fills RIC_TAXCODE and MH_CODE fills RIC_MHCODE. As with the detail rows,
    ' the date is objmast.RID_DATE.
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIC_SLNO, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_SL, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RI_NO, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIC_CACR, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.DMC_SLNO, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.IP_NO, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIC_TYPE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objclassfuncs.GetDateString(objmast.RID_DATE, "dd/MM/yyyy HH:mm:ss"), ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.OU_CODE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.CN_CODE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.PC_CODE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_MODULESLNO, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_UNIT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_QTY, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RID_ACTUALRATE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_RATE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_GROSS, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_DISPER, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_DISAMT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_NETAMT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIC_HOUR, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RMC_OCCUPBY, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RT_CODE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.DO_CODE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_COPAYMENTPER, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_COPAYMENT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_PTPAYABLE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_CREDIT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIC_SCHEME, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.INS_SLNO, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.US_CODE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.PD_CODE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.ITC_DOCNO, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.ITC_DOCTYPE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.SR_FEE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.BMC_CNT, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.VS_CODE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.sr_code, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_TAXCODE, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_TAXPER, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_TOTTAX, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_TOTTAXCH, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_TOTTAXCR, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_CGST, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_CGSTCH, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_CGSTCR, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_SGST, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_SGSTCH, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_SGSTCR, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.RIN_TAXSPLITPER, ""))
    MyDataCommand.Parameters.AddWithValue("?", If(objdto2.MH_CODE, ""))
    MyDataCommand.ExecuteNonQuery()
   Next
   ' The commit comes only after the last item insert, so a failure on any row rolls back the
   ' master and every earlier row.
   MyTransaction.Commit()
   MyConnection.Close()
   result = "saved"
  Catch ex As Exception
   ' Rollback runs only when a transaction was begun. The connection is then closed before
   ' logging, and the caller receives "failed" rather than an exception.
   If MyTransaction IsNot Nothing Then
    If MyTransaction IsNot Nothing Then MyTransaction.Rollback()
   End If
   MyConnection.Close()
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   result = "failed"
  End Try
  Return result
 End Function
 ''' <summary>
 ''' Lists credit notes with bill number, patient, scheme and customer, narrowed by _filter. A null
 ''' RIC_CANCEL becomes the text 'NULL' and a null RIC_SLNO becomes 0. Scheme and customer are outer
 ''' joins, and the admission must also share the bill's pt_no.
 ''' </summary>
 Public Function SearchCreditNote(Optional ByVal _filter As String = "") As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT iprefundmast.RID_DATE, "
   Query += "  iprefundmast.RI_NO, "
   ' RIC_CACR is shown as 'Cash' for 'C' and 'Credit' for 'R'; DECODE returns null for any other
   ' value.
   Query += "  DECODE(iprefundmast.RIC_CACR,'C','Cash','R','Credit')RIC_CACR, "
   Query += "  disbillmast.DM_NO, "
   Query += "  ipadmiss.pt_no, "
   Query += "  ipadmiss.ptc_ptname, "
   Query += "  schememast.SCC_DESC scheme, "
   Query += "  customer.CUC_NAME, "
   Query += "  disbillmast.dmc_slno,"
   Query += "  NVL(iprefundmast.RIC_CANCEL,'NULL')RIC_CANCEL, "
   Query += " nvl(iprefundmast.RIC_SLNO,0)RIC_SLNO "
   Query += " FROM ipadmiss, "
   Query += "  disbillmast, "
   Query += "  schememast, "
   Query += "  iprefundmast, "
   Query += "  customer "
   Query += "WHERE ipadmiss.ip_no      = disbillmast.ip_no "
   Query += "AND schememast.SC_CODE(+) = ipadmiss.SC_CODE "
   Query += "AND customer.cu_code(+)   = disbillmast.cu_code "
   Query += "AND ipadmiss.pt_no        = disbillmast.pt_no "
   ' _filter is placed before the final AND line, so it must be complete conditions that start
   ' with AND and end with a space, or the following 'AND iprefundmast...' text runs into it. No
   ' parameters are bound, so it cannot use '?' markers.
   Query += _filter
   Query += "AND iprefundmast.dmc_slno = disbillmast.dmc_slno"
   MyDataCommand.CommandText = Query
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Reads back the 'ROM' item rows of one credit note, joined to the DISRMRENTDETL row they came
 ''' from. The join uses DMC_SLNO, IP_NO, occupant, room type, category and RM_SLNO =
 ''' RIN_MODULESLNO. The tax columns hold the saved values, unlike the zero columns of
 ''' FetchRoomRentDetails. Acttax and tottax both read RIN_TOTTAX.
 ''' </summary>
 Public Function searchloadroomdetails(ByVal ricslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT IPREFUNDITEMDETL.RIC_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_SL Slno, "
   Query += "  IPREFUNDITEMDETL.RI_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_CACR, "
   Query += "  IPREFUNDITEMDETL.DMC_SLNO, "
   Query += "  IPREFUNDITEMDETL.IP_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_TYPE, "
   Query += "  IPREFUNDITEMDETL.RID_DATE, "
   Query += "  IPREFUNDITEMDETL.OU_CODE, "
   Query += "  IPREFUNDITEMDETL.CN_CODE, "
   Query += "  IPREFUNDITEMDETL.PC_CODE, "
   Query += "  PROCATEGORY.PCC_DESC Category, "
   Query += "  IPREFUNDITEMDETL.RIN_MODULESLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_UNIT Qty, "
   Query += "  IPREFUNDITEMDETL.RIN_QTY RefQty, "
   Query += "  IPREFUNDITEMDETL.RID_ACTUALRATE Rate, "
   Query += "  IPREFUNDITEMDETL.RIN_RATE RefRate, "
   Query += "  IPREFUNDITEMDETL.RIN_GROSS, "
   Query += "  IPREFUNDITEMDETL.RIN_DISPER DisP, "
   Query += "  IPREFUNDITEMDETL.RIN_DISAMT Discount, "
   Query += "  IPREFUNDITEMDETL.RIN_NETAMT refNetAmnt, "
   Query += "  IPREFUNDITEMDETL.RIC_HOUR, "
   ' Any RMC_OCCUPBY other than 'P', including null, is shown as 'Bystander'.
   Query += "  CASE WHEN IPREFUNDITEMDETL.RMC_OCCUPBY='P' THEN  'Patient' ELSE 'Bystander' END AS Ocby,  "
   Query += "  IPREFUNDITEMDETL.RT_CODE, "
   Query += "  IPREFUNDITEMDETL.DO_CODE, "
   Query += "  VS_CODE, "
   Query += "  SR_CODE, "
   Query += "  SR_FEE, "
   Query += "  RIN_COPAYMENTPER, "
   Query += "  RIN_COPAYMENT copay, "
   Query += "0 COPAYPER, "
   Query += "  RIN_PTPAYABLE, "
   Query += "  RIN_CREDIT, "
   Query += "  RIC_SCHEME, "
   Query += "  INS_SLNO, "
   Query += "  RIC_CANCEL, "
   Query += "  IPREFUNDITEMDETL.US_CODE, "
   Query += "  IPREFUNDITEMDETL.pd_code, "
   ' These '' columns come back null, adding empty columns to the result alongside the saved ones.
   Query += " '' Categorycode, "
   Query += " '' pdcode,"
   Query += " '' rtcode,"
   Query += " '' mslno,"
   Query += " '' rpcscheme, "
   Query += " DISRMRENTDETL.RDN_AMOUNT, "
   Query += " NVL (DISRMRENTDETL.RDN_REFNETAMT, 0) RDN_REFNETAMT, "
   Query += " NVL (DISRMRENTDETL.RDN_REFDAYS, 0) RDN_REFDAYS, "
   Query += " NVL( TAX.TXC_DESC , '') taxdesc,  "
   Query += " NVL( IPREFUNDITEMDETL.RIC_TAXCODE , '') taxcode,  "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXPER , 0) taxper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAX , 0) Acttax, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAX , 0) tottax, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCH , 0) tottaxch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCR , 0) tottaxcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1 , 0) cgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CH , 0) cgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CR , 0) cgstcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2 , 0) sgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CH , 0) sgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CR , 0) sgstcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLITPER , 0) splitper, "
   Query += " DISRMRENTDETL.RDN_DISAMT, "
   Query += " DISRMRENTDETL.RDN_DAYS "
   Query += " FROM IPREFUNDITEMDETL, "
   Query += "  PROCATEGORY,DISRMRENTDETL , TAX"
   Query += " WHERE IPREFUNDITEMDETL.RIC_TYPE               ='ROM' "
   Query += " AND IPREFUNDITEMDETL.PC_CODE = PROCATEGORY.PC_CODE "
   Query += " AND DISRMRENTDETL.DMC_SLNO=IPREFUNDITEMDETL.DMC_SLNO "
   Query += " AND DISRMRENTDETL.IP_NO=IPREFUNDITEMDETL.IP_NO "
   Query += " AND DISRMRENTDETL.RMC_OCCUPBY=IPREFUNDITEMDETL.RMC_OCCUPBY "
   Query += " AND DISRMRENTDETL.RT_CODE=IPREFUNDITEMDETL.RT_CODE "
   Query += " AND DISRMRENTDETL.PC_CODE=IPREFUNDITEMDETL.PC_CODE "
   Query += " AND DISRMRENTDETL.RM_SLNO=IPREFUNDITEMDETL.RIN_MODULESLNO  "
   Query += " AND IPREFUNDITEMDETL.RIC_TAXCODE = TAX.TX_CODE(+)  "
   Query += " AND IPREFUNDITEMDETL.RIC_SLNO                 =?"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(ricslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Reads back the 'SVR' item rows of one credit note, joined to PRODESCRIPTION and to the source
 ''' PATSERVICE row by DMC_SLNO, IP_NO and SV_SLNO = RIN_MODULESLNO. The service's quantity, rate,
 ''' discount and refunded net amount are added to each row, and cspan is the constant '1'.
 ''' </summary>
 Public Function searchloadservicedetails(ByVal ricslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT IPREFUNDITEMDETL.RIC_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_SL Slno, "
   Query += "  IPREFUNDITEMDETL.RI_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_CACR, "
   Query += "  IPREFUNDITEMDETL.DMC_SLNO, "
   Query += "  IPREFUNDITEMDETL.IP_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_TYPE, "
   Query += "  IPREFUNDITEMDETL.RID_DATE, "
   Query += "  IPREFUNDITEMDETL.OU_CODE, "
   Query += "  IPREFUNDITEMDETL.CN_CODE, "
   Query += "  IPREFUNDITEMDETL.PC_CODE, "
   Query += "  PROCATEGORY.PCC_DESC, "
   Query += "  PRODESCRIPTION.PDC_DESC Procedures, "
   Query += "  IPREFUNDITEMDETL.RIN_MODULESLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_UNIT Qty, "
   Query += "  IPREFUNDITEMDETL.RIN_QTY RefQty, "
   Query += "  IPREFUNDITEMDETL.RID_ACTUALRATE Rate, "
   Query += "  IPREFUNDITEMDETL.RIN_RATE RefRate, "
   Query += "  IPREFUNDITEMDETL.RIN_GROSS, "
   Query += "  IPREFUNDITEMDETL.RIN_DISPER DisP, "
   Query += "  IPREFUNDITEMDETL.RIN_DISAMT Discount, "
   Query += "  IPREFUNDITEMDETL.RIN_NETAMT refNetAmnt, "
   ' Hourly shows 'No' when RIC_HOUR is 'N' and a single space for any other value, including
   ' null.
   Query += "  CASE WHEN IPREFUNDITEMDETL.RIC_HOUR='N' THEN  'No' ELSE ' ' END AS Hourly, "
   Query += "  IPREFUNDITEMDETL.RMC_OCCUPBY, "
   Query += "  IPREFUNDITEMDETL.RT_CODE, "
   Query += "  IPREFUNDITEMDETL.DO_CODE, "
   Query += "  IPREFUNDITEMDETL.VS_CODE, "
   Query += "  IPREFUNDITEMDETL.SR_CODE, "
   Query += "  IPREFUNDITEMDETL.SR_FEE, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENTPER, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENT copay, "
   Query += "  IPREFUNDITEMDETL.RIN_PTPAYABLE, "
   Query += "  IPREFUNDITEMDETL.RIN_CREDIT, "
   Query += "  IPREFUNDITEMDETL.RIC_SCHEME, "
   Query += "  IPREFUNDITEMDETL.INS_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIC_CANCEL, "
   Query += "  IPREFUNDITEMDETL.US_CODE, "
   Query += "  IPREFUNDITEMDETL.pd_code, "
   Query += " '' Slno,"
   Query += " '' Categorycode,"
   Query += " ''pdcode, "
   Query += " ''richour,"
   Query += " '' mslno,"
   Query += " '' rpcscheme,"
   Query += " '1' cspan ,"
   Query += " '' display ,"
   Query += " ''   HStyle, "
   Query += " ''   copayperc, "
   Query += "   PATSERVICE.SVN_QTY, "
   Query += " PATSERVICE.SVN_RATE, "
   Query += " PATSERVICE.SVN_DISAMT, "
   Query += "  NVL(PATSERVICE.SVN_REFNETAMT,0) SVN_REFNETAMT, "
   Query += " NVL( TAX.TXC_DESC , '') taxdesc,  "
   Query += " NVL( IPREFUNDITEMDETL.RIC_TAXCODE , '') taxcode,  "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXPER , 0) taxper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAX , 0) tottax, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCH , 0) tottaxch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCR , 0) tottaxcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLITPER , 0) splitper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1 , 0) cgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CH , 0) cgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CR , 0) cgstcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2 , 0) sgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CH , 0) sgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CR , 0) sgstcr "
   Query += "  FROM IPREFUNDITEMDETL, "
   Query += "  PROCATEGORY, "
   Query += "  PRODESCRIPTION, "
   Query += "  PATSERVICE , TAX "
   Query += "WHERE RIC_TYPE               = 'SVR' "
   Query += "AND IPREFUNDITEMDETL.PC_CODE = PROCATEGORY.PC_CODE "
   Query += "AND IPREFUNDITEMDETL.PD_CODE = PRODESCRIPTION.PD_CODE "
   Query += " AND  IPREFUNDITEMDETL.DMC_SLNO = PATSERVICE.DMC_SLNO "
   Query += " AND  IPREFUNDITEMDETL.IP_NO = PATSERVICE.IP_NO "
   Query += " AND  IPREFUNDITEMDETL.RIN_MODULESLNO = PATSERVICE.SV_SLNO "
   Query += " AND  IPREFUNDITEMDETL.RIC_TAXCODE = TAX.TX_CODE(+) "
   Query += " AND  IPREFUNDITEMDETL.DMC_SLNO = PATSERVICE.DMC_SLNO "
   Query += "AND RIC_SLNO                =?"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(ricslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Reads back the 'IPV' item rows of one credit note, with doctor name, visit type, and the
 ''' PATVISIT row matched by DMC_SLNO, IP_NO and VS_SLNO = RIN_MODULESLNO. The visit's rate,
 ''' discount and refunded net amount are added to each row.
 ''' </summary>
 Public Function searchloadvisittype(ByVal ricslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT IPREFUNDITEMDETL.RIC_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_SL Slno, "
   Query += "  IPREFUNDITEMDETL.RI_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_CACR, "
   Query += "  IPREFUNDITEMDETL.DMC_SLNO, "
   Query += "  IPREFUNDITEMDETL.IP_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_TYPE, "
   Query += "  IPREFUNDITEMDETL.RID_DATE, "
   Query += "  IPREFUNDITEMDETL.OU_CODE, "
   Query += "  IPREFUNDITEMDETL.CN_CODE, "
   Query += "  IPREFUNDITEMDETL.PC_CODE, "
   Query += "  PROCATEGORY.PCC_DESC VisitType, "
   Query += "  IPREFUNDITEMDETL.RIN_MODULESLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_UNIT Qty, "
   Query += "  IPREFUNDITEMDETL.RIN_QTY RefQty, "
   Query += "  IPREFUNDITEMDETL.RID_ACTUALRATE Rate, "
   Query += "  IPREFUNDITEMDETL.RIN_RATE RefRate, "
   Query += "  IPREFUNDITEMDETL.RIN_GROSS, "
   Query += "  IPREFUNDITEMDETL.RIN_DISPER DisP, "
   Query += "  IPREFUNDITEMDETL.RIN_DISAMT Discount, "
   Query += "  IPREFUNDITEMDETL.RIN_NETAMT refNetAmnt, "
   Query += "  IPREFUNDITEMDETL.RIC_HOUR, "
   Query += "  IPREFUNDITEMDETL.RMC_OCCUPBY, "
   Query += "  IPREFUNDITEMDETL.RT_CODE, "
   Query += "  IPREFUNDITEMDETL.DO_CODE, "
   Query += "  DOCTOR.DOC_NAME Doctor, "
   Query += "  IPREFUNDITEMDETL.VS_CODE, "
   Query += "  VISITYPE.VSC_DESC, "
   Query += "  IPREFUNDITEMDETL.SR_CODE, "
   Query += "  IPREFUNDITEMDETL.SR_FEE, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENTPER, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENT copay, "
   Query += "  IPREFUNDITEMDETL.RIN_PTPAYABLE, "
   Query += "  IPREFUNDITEMDETL.RIN_CREDIT, "
   Query += "  IPREFUNDITEMDETL.RIC_SCHEME, "
   Query += "  IPREFUNDITEMDETL.INS_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIC_CANCEL, "
   Query += "  IPREFUNDITEMDETL.US_CODE, "
   Query += "  IPREFUNDITEMDETL.pd_code, "
   Query += "  '' Categorycode, "
   Query += "  '' pdcode, "
   Query += "  '' Slno, "
   Query += "  '' mslno, "
   Query += "  '' rpcscheme, "
   Query += " '1' cspan ,"
   Query += " '' display ,"
   Query += " ''   HStyle, "
   Query += " ''   copayperc, "
   Query += " PATVISIT.VSN_RATE, "
   Query += " PATVISIT.VSN_DISAMT, "
   Query += " PATVISIT.VSN_REFNETAMT, "
   Query += " NVL( TAX.TXC_DESC , '') taxdesc,  "
   Query += " NVL( IPREFUNDITEMDETL.RIC_TAXCODE , '') taxcode,  "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXPER , 0) taxper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAX , 0) tottax, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCH , 0) tottaxch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCR , 0) tottaxcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLITPER , 0) splitper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1 , 0) cgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CH , 0) cgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CR , 0) cgstcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2 , 0) sgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CH , 0) sgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CR , 0) sgstcr "
   Query += "FROM IPREFUNDITEMDETL, "
   Query += "  PROCATEGORY, "
   Query += "  DOCTOR, "
   Query += "  VISITYPE, "
   Query += "  PATVISIT , TAX "
   Query += "WHERE RIC_TYPE          = 'IPV' "
   Query += "AND PROCATEGORY.PC_CODE = IPREFUNDITEMDETL.PC_CODE "
   ' DOCTOR and VISITYPE are inner joins, so an item whose DO_CODE or VS_CODE lacks a master row
   ' is not returned. TAX is outer.
   Query += "AND DOCTOR.DO_CODE      = IPREFUNDITEMDETL.DO_CODE "
   Query += "AND VISITYPE.VS_CODE    = IPREFUNDITEMDETL.VS_CODE "
   Query += "AND PATVISIT.DMC_SLNO    = IPREFUNDITEMDETL.DMC_SLNO "
   Query += "AND PATVISIT.IP_NO    = IPREFUNDITEMDETL.IP_NO "
   Query += "AND TAX.TX_CODE(+)    = IPREFUNDITEMDETL.RIC_TAXCODE "
   Query += "AND PATVISIT.VS_SLNO    = IPREFUNDITEMDETL.RIN_MODULESLNO "
   Query += "AND RIC_SLNO             =?"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(ricslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Returns the saved totals, payment split and remarks of one IPREFUNDMAST row.
 ''' RIN_COPAYDED_CREDIT is 0 when null; the other amounts are returned as stored.
 ''' </summary>
 Public Function getrefundamountdetails(ByVal ricslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += " SELECT NVL(RIN_COPAYDED_CREDIT,0) RIN_COPAYDED_CREDIT,RIN_CASH,RIN_CARD,RIN_CHEQUE, "
   Query += "RIN_GROSS , RIN_DISCOUNT , RIN_NETAMT, RIN_PTPAYABLE , RIN_NONINSURED, RIN_CREDIT, RIN_TOTTAX, RIC_REMARKS "
   Query += "  FROM IPREFUNDMAST WHERE RIC_SLNO = ? "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(ricslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Reads back every 'SUG' item row of one credit note with surgery, category and doctor names,
 ''' whatever its SR_FEE; searchloadsurgerybottom returns only the 'OT' subset. SURMAST, PROCATEGORY
 ''' and DOCTOR are inner joins, so an item with an unmatched code is left out.
 ''' </summary>
 Public Function searchloadsurgerytop(ByVal ricslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT IPREFUNDITEMDETL.RIC_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_SL Slno, "
   Query += "  IPREFUNDITEMDETL.RI_NO, "
   Query += "  SURMAST.SRC_DESC, "
   Query += "  IPREFUNDITEMDETL.RIC_CACR, "
   Query += "  IPREFUNDITEMDETL.DMC_SLNO, "
   Query += "  IPREFUNDITEMDETL.IP_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_TYPE, "
   Query += "  IPREFUNDITEMDETL.RID_DATE, "
   Query += "  IPREFUNDITEMDETL.OU_CODE, "
   Query += "  IPREFUNDITEMDETL.CN_CODE, "
   Query += "  IPREFUNDITEMDETL.PC_CODE, "
   Query += "  PROCATEGORY.PCC_DESC Category, "
   Query += "  IPREFUNDITEMDETL.RIN_MODULESLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_UNIT, "
   Query += "  IPREFUNDITEMDETL.RIN_QTY, "
   Query += "  IPREFUNDITEMDETL.RID_ACTUALRATE Rate, "
   Query += "  IPREFUNDITEMDETL.RIN_RATE RefRate, "
   Query += "  IPREFUNDITEMDETL.RIN_GROSS, "
   Query += "  IPREFUNDITEMDETL.RIN_DISPER DisP, "
   Query += "  IPREFUNDITEMDETL.RIN_DISAMT Discount, "
   Query += "  IPREFUNDITEMDETL.RIN_NETAMT RefNetAmnt, "
   Query += "  IPREFUNDITEMDETL.RIC_HOUR, "
   Query += "  IPREFUNDITEMDETL.RMC_OCCUPBY, "
   Query += "  IPREFUNDITEMDETL.RT_CODE, "
   Query += "  IPREFUNDITEMDETL.DO_CODE, "
   Query += "  DOCTOR.DOC_NAME Doctor, "
   Query += "  IPREFUNDITEMDETL.VS_CODE, "
   Query += "  IPREFUNDITEMDETL.SR_CODE, "
   Query += "  IPREFUNDITEMDETL.SR_FEE, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENTPER, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENT copay, "
   Query += "  IPREFUNDITEMDETL.RIN_PTPAYABLE, "
   Query += "  IPREFUNDITEMDETL.RIN_CREDIT, "
   Query += "  IPREFUNDITEMDETL.RIC_SCHEME, "
   Query += "  IPREFUNDITEMDETL.INS_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIC_CANCEL, "
   Query += "  IPREFUNDITEMDETL.US_CODE, "
   Query += "  IPREFUNDITEMDETL.pd_code, "
   Query += "  RIC_MHCODE, "
   Query += "  ''docode, "
   Query += "  ''Categorycode, "
   Query += "  '1'cspan, "
   Query += "  ''display, "
   Query += "  ''HStyle, "
   Query += "  '' srslno, "
   Query += "  '' rpcscheme, "
   Query += " NVL( TAX.TXC_DESC , '') taxdesc,  "
   Query += " NVL( IPREFUNDITEMDETL.RIC_TAXCODE , '') taxcode,  "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXPER , 0) taxper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAX , 0) tottax, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCH , 0) tottaxch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCR , 0) tottaxcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLITPER , 0) splitper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1 , 0) cgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CH , 0) cgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CR , 0) cgstcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2 , 0) sgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CH , 0) sgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CR , 0) sgstcr "
   Query += "FROM IPREFUNDITEMDETL, "
   Query += "  SURMAST, "
   Query += "  PROCATEGORY, "
   Query += "  DOCTOR, "
   Query += "  TAX "
   Query += "WHERE RIC_TYPE               ='SUG' "
   Query += "AND SURMAST.SR_CODE          = IPREFUNDITEMDETL.SR_CODE "
   Query += "AND PROCATEGORY.PC_CODE      = IPREFUNDITEMDETL.PC_CODE "
   Query += "AND IPREFUNDITEMDETL.DO_CODE = DOCTOR.DO_CODE "
   Query += "AND TAX.TX_CODE(+) = IPREFUNDITEMDETL.RIC_TAXCODE "
   Query += "AND RIC_SLNO                 =?"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(ricslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Reads back the 'SUG' items with SR_FEE 'OT', joined to the PATSUROTHER line by SR_SLNO =
 ''' RIN_MODULESLNO and PD_CODE, and adds that line's PDN_AMOUNT. For these rows RIN_MODULESLNO
 ''' therefore holds a surgery serial number. RIC_SCHEME is returned under the name RPC_SCHEME,
 ''' which is the name FetchSurgeryDetailsBottom uses.
 ''' </summary>
 Public Function searchloadsurgerybottom(ByVal ricslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT IPREFUNDITEMDETL.RIC_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_SL Slno, "
   Query += "  SURMAST.SRC_DESC, "
   Query += "  IPREFUNDITEMDETL.RI_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_CACR, "
   Query += "  IPREFUNDITEMDETL.DMC_SLNO, "
   Query += "  IPREFUNDITEMDETL.IP_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_TYPE, "
   Query += "  IPREFUNDITEMDETL.RID_DATE, "
   Query += "  IPREFUNDITEMDETL.OU_CODE, "
   Query += "  IPREFUNDITEMDETL.CN_CODE, "
   Query += "  IPREFUNDITEMDETL.PC_CODE, "
   Query += "  IPREFUNDITEMDETL.RIN_MODULESLNO mslno, "
   Query += "  IPREFUNDITEMDETL.RIN_UNIT Qty, "
   Query += "  IPREFUNDITEMDETL.RIN_QTY RefQty, "
   Query += "  IPREFUNDITEMDETL.RID_ACTUALRATE Rate, "
   Query += "  IPREFUNDITEMDETL.RIN_RATE RefRate, "
   Query += "  IPREFUNDITEMDETL.RIN_GROSS, "
   Query += "  IPREFUNDITEMDETL.RIN_DISPER Disp, "
   Query += "  IPREFUNDITEMDETL.RIN_DISAMT Discount, "
   Query += "  IPREFUNDITEMDETL.RIN_NETAMT RefNetAmount, "
   Query += "  IPREFUNDITEMDETL.RIC_HOUR Hourly, "
   Query += "  IPREFUNDITEMDETL.RMC_OCCUPBY, "
   Query += "  IPREFUNDITEMDETL.RT_CODE, "
   Query += "  IPREFUNDITEMDETL.DO_CODE, "
   Query += "  IPREFUNDITEMDETL.VS_CODE, "
   Query += "  IPREFUNDITEMDETL.SR_CODE srcode, "
   Query += "  IPREFUNDITEMDETL.SR_FEE, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENTPER, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENT CoPay, "
   Query += "  IPREFUNDITEMDETL.RIN_PTPAYABLE, "
   Query += "  IPREFUNDITEMDETL.RIN_CREDIT, "
   Query += "  IPREFUNDITEMDETL.RIC_SCHEME RPC_SCHEME , "
   Query += "  IPREFUNDITEMDETL.INS_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIC_CANCEL, "
   Query += "  prodescription.pdc_desc Procedures, "
   Query += "  IPREFUNDITEMDETL.US_CODE, "
   Query += "  IPREFUNDITEMDETL.pd_code, "
   Query += "  RIC_MHCODE, "
   Query += "  ''PDCode, "
   Query += "  '1'cspan, "
   Query += "  ''display, "
   Query += "  ''HStyle, "
   Query += "  '' srslno, "
   Query += "  PATSUROTHER.PDN_AMOUNT, "
   Query += " NVL( TAX.TXC_DESC , '') taxdesc,  "
   Query += " NVL( IPREFUNDITEMDETL.RIC_TAXCODE , '') taxcode,  "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXPER , 0) taxper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAX , 0) tottax, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCH , 0) tottaxch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCR , 0) tottaxcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLITPER , 0) splitper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1 , 0) cgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CH , 0) cgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CR , 0) cgstcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2 , 0) sgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CH , 0) sgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CR , 0) sgstcr "
   Query += "FROM IPREFUNDITEMDETL, "
   Query += "  prodescription, "
   Query += "  SURMAST,PATSUROTHER ,  TAX "
   Query += "WHERE RIC_TYPE             ='SUG' "
   Query += "AND prodescription.pd_code = IPREFUNDITEMDETL.pd_code "
   Query += "AND SURMAST.SR_CODE        = IPREFUNDITEMDETL.SR_CODE "
   Query += "AND PATSUROTHER.SR_SLNO = IPREFUNDITEMDETL.RIN_MODULESLNO "
   Query += "AND PATSUROTHER.PD_CODE = IPREFUNDITEMDETL.PD_CODE "
   Query += "AND TAX.TX_CODE(+) = IPREFUNDITEMDETL.RIC_TAXCODE "
   Query += "AND RIC_SLNO               =?"
   Query += "AND SR_FEE                 ='OT'"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(ricslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Reads back the 'BIL' item rows of one credit note. RIN_MODULESLNO holds the billmast serial
 ''' number and BMC_CNT picks the billdetl line within that bill, so both must be saved on the item
 ''' for it to be found. totqty is a constant 0.00.
 ''' </summary>
 Public Function searchloadbill(ByVal ricslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT IPREFUNDITEMDETL.RIC_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_SL Slno, "
   Query += "  IPREFUNDITEMDETL.RI_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_CACR, "
   Query += "  IPREFUNDITEMDETL.DMC_SLNO, "
   Query += "  IPREFUNDITEMDETL.IP_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_TYPE, "
   Query += "  IPREFUNDITEMDETL.RID_DATE, "
   Query += "  IPREFUNDITEMDETL.OU_CODE, "
   Query += "  IPREFUNDITEMDETL.CN_CODE, "
   Query += "  IPREFUNDITEMDETL.PC_CODE, "
   Query += "  IPREFUNDITEMDETL.RIN_MODULESLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_UNIT BalQty, "
   Query += "  IPREFUNDITEMDETL.RIN_QTY RefQty2, "
   Query += "  IPREFUNDITEMDETL.RID_ACTUALRATE Rate, "
   Query += "  IPREFUNDITEMDETL.RIN_RATE RefRate, "
   Query += "  IPREFUNDITEMDETL.RIN_GROSS, "
   Query += "  IPREFUNDITEMDETL.RIN_DISPER DisP, "
   Query += "  IPREFUNDITEMDETL.RIN_DISAMT Discount, "
   Query += "  IPREFUNDITEMDETL.RIN_NETAMT refNetAmnt, "
   Query += "  IPREFUNDITEMDETL.RIC_HOUR, "
   Query += "  IPREFUNDITEMDETL.RMC_OCCUPBY, "
   Query += "  IPREFUNDITEMDETL.RT_CODE, "
   Query += "  IPREFUNDITEMDETL.DO_CODE, "
   Query += "  IPREFUNDITEMDETL.VS_CODE, "
   Query += "  IPREFUNDITEMDETL.SR_CODE, "
   Query += "  IPREFUNDITEMDETL.SR_FEE, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENTPER, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENT copay, "
   Query += "  IPREFUNDITEMDETL.RIN_PTPAYABLE, "
   Query += "  IPREFUNDITEMDETL.RIN_CREDIT, "
   Query += "  IPREFUNDITEMDETL.RIC_SCHEME, "
   Query += "  IPREFUNDITEMDETL.INS_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIC_CANCEL, "
   Query += "  IPREFUNDITEMDETL.US_CODE, "
   Query += "  IPREFUNDITEMDETL.pd_code, "
   Query += "  PRODESCRIPTION.PDC_DESC Procedures, "
   Query += "  0.00 totqty , "
   Query += "  billmast.bm_no, "
   Query += " billmast.bmd_date, "
   Query += "  IPREFUNDITEMDETL.BMC_CNT, "
   Query += "  '' Category, "
   Query += "  '' Slno, "
   Query += "  '' Categorycode, "
   Query += "  '' pdcode, "
   Query += "  '' mslno, "
   Query += "  '' rpcscheme, "
   Query += "  '1' cspan ,"
   Query += " '' display ,"
   Query += " ''   HStyle, "
   Query += " ''   copayperc, "
   Query += " BILLDETL.PDN_QTY,  "
   Query += " BILLDETL.PDN_RATE,  "
   Query += " Nvl(BILLDETL.BDN_REFUND,0) REFQTY,  "
   Query += " BILLDETL.BMN_DISAMT,  "
   Query += " NVL(BILLDETL.BMN_IPCRNOTEAMT,0) BMN_IPCRNOTEAMT,  "
   Query += " NVL( TAX.TXC_DESC , '') taxdesc,  "
   Query += " NVL( IPREFUNDITEMDETL.RIC_TAXCODE , '') taxcode,  "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXPER , 0) taxper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAX , 0) tottax, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCH , 0) tottaxch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCR , 0) tottaxcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLITPER , 0) splitper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1 , 0) cgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CH , 0) cgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CR , 0) cgstcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2 , 0) sgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CH , 0) sgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CR , 0) sgstcr "
   Query += "FROM IPREFUNDITEMDETL, "
   Query += "  billmast, "
   Query += "  PRODESCRIPTION, "
   Query += "  BILLDETL,TAX "
   Query += "WHERE billmast.bmc_slno    = IPREFUNDITEMDETL.RIN_MODULESLNO "
   Query += "AND RIC_TYPE               = 'BIL' "
   Query += "AND PRODESCRIPTION.pd_code = IPREFUNDITEMDETL.pd_code "
   ' The original quantity, rate, refunded quantity, discount and BMN_IPCRNOTEAMT all come from
   ' the billdetl line matched here by serial number and BMC_CNT.
   Query += "AND BILLDETL.BMC_SLNO = IPREFUNDITEMDETL.RIN_MODULESLNO "
   Query += "AND BILLDETL.BMC_CNT = IPREFUNDITEMDETL.BMC_CNT "
   Query += "AND TAX.TX_CODE(+)    = IPREFUNDITEMDETL.RIC_TAXCODE "
   Query += "AND RIC_SLNO                =?"
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(ricslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Reads back the 'PHY' item rows of one credit note. RIN_MODULESLNO holds the pbillmast serial
 ''' number and PD_CODE holds the medicine's item code. Balance, NetAmnt, retlqty and the strip,
 ''' pack and break fields are constant placeholders, while RefQty is the bill line's BDN_RETQTY.
 ''' </summary>
 Public Function searchloadpharmacy(ByVal ricslno As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "SELECT IPREFUNDITEMDETL.RIC_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_SL Slno, "
   Query += "  IPREFUNDITEMDETL.RI_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_CACR, "
   Query += "  IPREFUNDITEMDETL.DMC_SLNO, "
   Query += "  IPREFUNDITEMDETL.IP_NO, "
   Query += "  IPREFUNDITEMDETL.RIC_TYPE, "
   Query += "  IPREFUNDITEMDETL.RID_DATE, "
   Query += "  IPREFUNDITEMDETL.OU_CODE, "
   Query += "  IPREFUNDITEMDETL.CN_CODE, "
   Query += "  IPREFUNDITEMDETL.PC_CODE, "
   Query += "  IPREFUNDITEMDETL.RIN_MODULESLNO, "
   Query += "  IPREFUNDITEMDETL.RIN_UNIT Qty, "
   Query += "  IPREFUNDITEMDETL.RIN_QTY, "
   Query += "  IPREFUNDITEMDETL.RID_ACTUALRATE Rate, "
   Query += "  IPREFUNDITEMDETL.RIN_RATE RefRate, "
   Query += "  IPREFUNDITEMDETL.RIN_GROSS, "
   Query += "  IPREFUNDITEMDETL.RIN_DISPER DisP, "
   Query += "  IPREFUNDITEMDETL.RIN_DISAMT Discount, "
   Query += "  IPREFUNDITEMDETL.RIN_NETAMT refNetAmnt, "
   Query += "  IPREFUNDITEMDETL.RIC_HOUR, "
   Query += "  IPREFUNDITEMDETL.RMC_OCCUPBY, "
   Query += "  IPREFUNDITEMDETL.RT_CODE, "
   Query += "  IPREFUNDITEMDETL.DO_CODE, "
   Query += "  IPREFUNDITEMDETL.VS_CODE, "
   Query += "  IPREFUNDITEMDETL.SR_CODE, "
   Query += "  IPREFUNDITEMDETL.SR_FEE, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENTPER, "
   Query += "  IPREFUNDITEMDETL.RIN_COPAYMENT copay, "
   Query += "  IPREFUNDITEMDETL.RIN_PTPAYABLE, "
   Query += "  IPREFUNDITEMDETL.RIN_CREDIT, "
   Query += "  IPREFUNDITEMDETL.RIC_SCHEME, "
   Query += "  IPREFUNDITEMDETL.INS_SLNO, "
   Query += "  IPREFUNDITEMDETL.RIC_CANCEL, "
   Query += "  IPREFUNDITEMDETL.US_CODE, "
   Query += "  IPREFUNDITEMDETL.pd_code, "
   Query += "  0.00 Balance, "
   Query += "  0.00 NetAmnt, "
   Query += "  NVL(RIN_LOOSE,0) Loose, "
   Query += "  pbillmast.bm_no, "
   Query += "  pbillmast.bmd_date, "
   Query += "  IPREFUNDITEMDETL.BMC_CNT, "
   Query += "  meddesc.ITC_DESC Medicine, "
   Query += "  IPREFUNDITEMDETL.ITC_DOCNO, "
   Query += "  IPREFUNDITEMDETL.ITC_DOCTYPE, "
   Query += "  0 itn_strip, "
   Query += "  0 itn_pack, "
   Query += "  '' itc_mrptype, "
   Query += "  0 itn_breakqty, "
   Query += "  PBILLDETL.BDN_RETQTY RefQty , "
   Query += "  0.00 retlqty, "
   Query += "  '' Slno, "
   Query += "  '' Categorycode, "
   Query += "  '' pdcode, "
   Query += "  '' rpcscheme, "
   Query += "  '1' cspan ,"
   Query += " '' display ,"
   Query += " ''   HStyle, "
   Query += " PBILLDETL.BDN_QTY,  "
   Query += " NVL(PBILLDETL.BMN_DISAMT,0)BMN_DISAMT, "
   Query += " NVL(PBILLDETL.BMN_IPCRNOTEAMT,0) BMN_IPCRNOTEAMT , "
   Query += " (select PCC_DESC from procategory where procategory.PC_CODE=IPREFUNDITEMDETL.PC_CODE) PC_DESC,  "
   Query += " NVL( TAX.TXC_DESC , '') taxdesc,  "
   Query += " NVL( IPREFUNDITEMDETL.RIC_TAXCODE , '') taxcode,  "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXPER , 0) taxper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAX , 0) tottax, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCH , 0) tottaxch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TOTTAXCR , 0) tottaxcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLITPER , 0) splitper, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1 , 0) cgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CH , 0) cgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT1CR , 0) cgstcr, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2 , 0) sgst, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CH , 0) sgstch, "
   Query += " NVL( IPREFUNDITEMDETL.RIN_TAXSPLIT2CR , 0) sgstcr "
   Query += "FROM IPREFUNDITEMDETL, "
   Query += "  pbillmast, "
   Query += "  meddesc, "
   Query += "  pbilldetl , TAX "
   Query += "WHERE pbillmast.bmc_slno     = IPREFUNDITEMDETL.RIN_MODULESLNO "
   Query += "AND RIC_TYPE                 = 'PHY' "
   Query += "AND RIC_SLNO                 =?"
   Query += "AND pbilldetl.it_code        =meddesc.it_code "
   ' The item code is matched to meddesc and, through it, to pbilldetl lines of the same bill, so
   ' a bill holding that item on more than one line yields one row per line.
   Query += "AND IPREFUNDITEMDETL.pd_code = meddesc.it_code "
   Query += "AND pbillmast.bmc_slno       = pbilldetl.bmc_slno"
   Query += " AND TAX.TX_CODE(+)    = IPREFUNDITEMDETL.RIC_TAXCODE "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(ricslno, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Reads PAC_BLKPOSTEDDATA from faparam for mhcode, with NVL giving 'N' when the column is null.
 ''' The status starts as "0". When no faparam row exists, ExecuteScalar returns Nothing, which
 ''' IsDBNull does not treat as DBNull, so status becomes Nothing. An exception also returns
 ''' Nothing.
 ''' </summary>
 Public Function Blockposteddata(ByVal mhcode As String) As String
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim Query As String = ""
  Dim status As String
  status = "0"
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query += "select NVL(PAC_BLKPOSTEDDATA,'N')PAC_BLKPOSTEDDATA  from faparam  where  mh_code=?   "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(mhcode, ""))
   ' The connection is not closed on this path; the Dispose in Finally closes it.
   If Not IsDBNull(MyDataCommand.ExecuteScalar) Then
    status = MyDataCommand.ExecuteScalar
   End If
   Return status
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Cancels one credit note in a transaction. RIC_CANCEL becomes 'C' on its IPREFUNDMAST,
 ''' IPREFUNDDETL and IPREFUNDITEMDETL rows, and then an APPLOG row records the cancellation. The
 ''' return value is the APPLOG insert's row count as text, normally "1"; the three update counts
 ''' are overwritten and not returned. Any exception returns Nothing without reaching the commit.
 ''' </summary>
 Public Function Billcancel(ByVal RIC_SLNO As String, ByVal ptno As String, ByVal usercode As String, ByVal remarks As String,
     Optional cucode As String = "",
     Optional ByVal paymenttype As String = "",
     Optional ByVal netamount As String = "",
     Optional ByVal billno As String = "") As String
  Dim MyAppSettings As New AppSettings
  Dim objclassfuncs As New ClassDbFunctions
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyTransaction As OleDbTransaction
  Dim status, Query As String
  Query = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   MyTransaction = MyConnection.BeginTransaction
   MyDataCommand.Transaction = MyTransaction
   ' The updates do not test the current RIC_CANCEL, so calling this twice for the same RIC_SLNO
   ' updates the rows again and writes a second APPLOG entry.
   Query = " update IPREFUNDMAST set  RIC_CANCEL = 'C'  where  RIC_SLNO = ?  "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.Clear()
   MyDataCommand.Parameters.AddWithValue("?", If(RIC_SLNO, ""))
   status = MyDataCommand.ExecuteNonQuery()

   Query = " update IPREFUNDDETL set  RIC_CANCEL = 'C'  where  RIC_SLNO = ?  "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.Clear()
   MyDataCommand.Parameters.AddWithValue("?", If(RIC_SLNO, ""))
   status = MyDataCommand.ExecuteNonQuery()

   Query = " update IPREFUNDITEMDETL set  RIC_CANCEL = 'C'  where  RIC_SLNO = ?  "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.Clear()
   MyDataCommand.Parameters.AddWithValue("?", If(RIC_SLNO, ""))
   status = MyDataCommand.ExecuteNonQuery()

   Dim paytype As String = ""
   ' Maps the payment type to a label: 'C' or 'Cash' gives CASH, 'R' or 'Credit' gives CREDIT, and
   ' anything else, including the default empty string, gives COMPLIMENT.
   If paymenttype = "C" Or paymenttype = "Cash" Then
    paytype = "CASH"
   ElseIf paymenttype = "R" Or paymenttype = "Credit" Then
    paytype = "CREDIT"
   Else
    paytype = "COMPLIMENT"
   End If

   ' With a customer code, the customer's name is looked up inside the same transaction and
   ' appended in parentheses. If the code has no CUSTOMER row, ExecuteScalar gives Nothing and the
   ' parentheses stay empty.
   If cucode <> "" Then
    Query = "SELECT CUC_NAME FROM CUSTOMER  WHERE CU_CODE =  ?  "
    MyDataCommand.CommandText = Query
    MyDataCommand.Parameters.Clear()
    MyDataCommand.Parameters.AddWithValue("?", If(cucode, ""))
    Dim cuname
    cuname = MyDataCommand.ExecuteScalar
    paytype = paytype & " ( " & cuname & " ) "
   End If
   ' netamount is formatted with two decimals using the current culture. Type 'R', customer name
   ' ABC and netamount "1234.5" give "CREDIT ( ABC ) 1,234.50" under comma grouping. Without a
   ' customer the number follows the label directly, as in "CASH500.00". An empty or non-numeric
   ' netamount makes FormatNumber throw, which ends in the Catch before the commit.
   paytype = paytype & FormatNumber(netamount, 2)
   ' CType gives Nothing when the session entry is missing, and If(Hocode, "") below then binds an
   ' empty string.
   Dim Hocode As String = CType(System.Web.HttpContext.Current.Session("HoCode"), String)
   Query = " INSERT INTO APPLOG ( "
   Query += "   APC_MODULE, APD_DATE,  "
   Query += "   APC_DOCNO, APD_DOCDATE, APC_TYPE,  "
   Query += "   APC_BEFORE, APC_ACTION, APC_AFTER,  "
   Query += "   PT_NO, US_CODE, APC_REASON,  "
   Query += "   DA_CODE)  "
   Query += "VALUES ("
   Query += " 'IP', "
   Query += " SYSDATE , "
   Query += " ?, "
   Query += " SYSDATE , "
   Query += " 'CREDIT NOTE', "
   Query += " ?, "
   Query += " 'C', "
   Query += "?, "
   Query += " ?, "
   Query += " ? , "
   Query += " ?, "
   Query += " ? ) "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.Clear()
   ' The markers are bound as APC_DOCNO, APC_BEFORE, APC_AFTER, PT_NO, US_CODE, APC_REASON and
   ' DA_CODE. The same paytype text goes into both before and after. Left cuts remarks to 50
   ' characters and returns "" for Nothing. The DA_CODE column receives the session HoCode.
   MyDataCommand.Parameters.AddWithValue("?", If(billno, ""))
   MyDataCommand.Parameters.AddWithValue("?", paytype)
   MyDataCommand.Parameters.AddWithValue("?", paytype)
   MyDataCommand.Parameters.AddWithValue("?", If(ptno, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(usercode, ""))
   MyDataCommand.Parameters.AddWithValue("?", Left(remarks, 50))
   MyDataCommand.Parameters.AddWithValue("?", If(Hocode, ""))
   ' status holds the Integer row count of the insert and is converted to String on return.
   status = MyDataCommand.ExecuteNonQuery
   MyTransaction.Commit()
   MyConnection.Close()
   Return status
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Adds one TRANSBLCKIPLOG row for module 'IP', stamped with SYSDATE, from the DTO's screen, key,
 ''' machine, OS user, trc_EDUSCODE, trn_orasid, trn_oraserial and trc_websessionid.
 ''' CheckTransactionBlock reads rows of screens 'DBED' and 'CNGN' by key. Returns True after the
 ''' commit, or False after rollback and logging.
 ''' </summary>
 Public Function InsertTransactionBlock(ByVal Obj_IPCreditNotedto As IPCreditNoteDto) As Boolean
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim MyTransaction As OleDbTransaction
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   MyTransaction = MyConnection.BeginTransaction
   MyDataCommand.Transaction = MyTransaction
   Query = " INSERT INTO TRANSBLCKIPLOG (trc_module, "
   Query += "                            trc_screen, "
   Query += "                            trc_pkslno, "
   Query += "                            trc_MACHINE, "
   Query += "                            trc_OSUSER, "
   Query += "                            trc_EDUSCODE, "
   Query += "                            trd_date, "
   Query += "                            trn_orasid, "
   Query += "                            trn_oraserial, "
   Query += "                            trc_websessionid) "
   Query += "     VALUES ('IP', "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             SYSDATE, "
   Query += "             ?, "
   Query += "             ?, "
   Query += "             ?) "
   MyDataCommand.CommandText = Query
   ' The DTO field trn_screen fills trc_screen. RemoveTransactionBlock deletes by the same screen,
   ' key and web session id, so both calls must carry identical values for the row to be removed.
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trn_screen, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trc_pkslno, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trc_MACHINE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trc_OSUSER, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trc_EDUSCODE, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trn_orasid, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trn_oraserial, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trc_websessionid, ""))
   MyDataCommand.ExecuteNonQuery()
   MyTransaction.Commit()
   MyConnection.Close()
   Return True
  Catch ex As Exception
   If MyTransaction IsNot Nothing Then
    If MyTransaction IsNot Nothing Then MyTransaction.Rollback()
   End If
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return False
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Deletes the TRANSBLCKIPLOG rows for module 'IP' that match the DTO's screen, key and
 ''' trc_websessionid. Only rows written with the same web session id are removed, and rows added
 ''' from other sessions remain. It returns True even when no row matched.
 ''' </summary>
 Public Function RemoveTransactionBlock(ByVal Obj_IPCreditNotedto As IPCreditNoteDto) As Boolean
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim MyTransaction As OleDbTransaction
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   MyTransaction = MyConnection.BeginTransaction
   MyDataCommand.Transaction = MyTransaction
   Query = " DELETE FROM TRANSBLCKIPLOG "
   Query += "      WHERE     trc_module = 'IP' "
   Query += "            AND trc_screen = ? "
   Query += "            AND trc_pkslno = ? "
   ' Matching on trc_websessionid as well as the key means a lock row whose session id differs
   ' from the one the DTO carries now is left in place, and CheckTransactionBlock keeps reporting
   ' it.
   Query += "            AND trc_websessionid = ? "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trn_screen, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trc_pkslno, ""))
   MyDataCommand.Parameters.AddWithValue("?", If(Obj_IPCreditNotedto.trc_websessionid, ""))
   MyDataCommand.ExecuteNonQuery()
   MyTransaction.Commit()
   MyConnection.Close()
   Return True
  Catch ex As Exception
   If MyTransaction IsNot Nothing Then
    If MyTransaction IsNot Nothing Then MyTransaction.Rollback()
   End If
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return False
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
 ''' <summary>
 ''' Same shape as FetchVisitcode, reading IPC_CANTEENCODE but returning its description under the
 ''' alias VSDESC, so callers read that column name.
 ''' </summary>
 Public Function FetchPastrycode(mhcode As String) As DataTable
  Dim MyAppSettings As New AppSettings
  Dim MyConnection As New OleDbConnection
  Dim MyDataCommand As New OleDbCommand
  Dim MyDataTable As New DataTable
  Dim Query As String = ""
  Try
   MyConnection.ConnectionString = MyAppSettings.GetConnectionString()
   MyConnection.Open()
   MyDataCommand.Connection = MyConnection
   Query = " SELECT IPC_CANTEENCODE, "
   Query += "       (SELECT PCC_DESC "
   Query += "          FROM procategory "
   Query += "         WHERE procategory.PC_CODE = ipparam.IPC_CANTEENCODE) "
   Query += "          VSDESC "
   Query += "  FROM ipparam "
   Query += " WHERE mh_code = ? "
   MyDataCommand.CommandText = Query
   MyDataCommand.Parameters.AddWithValue("?", If(mhcode, ""))
   Using MyDataReader As OleDbDataReader = MyDataCommand.ExecuteReader
    MyDataTable.Load(MyDataReader)
   End Using
   MyConnection.Close()
   Return MyDataTable
  Catch ex As Exception
   MyAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
   Return Nothing
  Finally
   MyDataCommand.Dispose()
   MyConnection.Dispose()
  End Try
 End Function
End Class
