' Reads and writes the Oracle tables behind TV display screens and pharmacy dispensing through OLE
' DB: device-to-user-group mappings, pharmacy bill lists, the next daily token number,
' room-to-outlet-and-counter mappings, and outlet and counter lookups. Every method except
' GetRoomPharmacyMapping creates its own AppSettings, opens a fresh OleDbConnection from its
' connection string, runs its SQL, and disposes the command and connection in Finally. Values are
' bound as positional '?' parameters, which OLE DB matches by the order they are added rather than
' by name, so each parameter must be added in the same position as its placeholder in the SQL
' text. Errors raised inside each Try are logged through SaveTextToFile and returned as Nothing, 0
' or False. The save and delete methods write each change and an APPLOG row inside one
' transaction.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports System.Web
Imports System.Data.OleDb
Imports System.Reflection

Imports Cylaza.Sysatro.CAS.Core
Imports System.Linq


#End Region

#Region "TVDispalySystem Media Class"
''' <summary>
''' TVDispalSystem Media Class
''' </summary>
Partial Public Class TVDisplaySystemDAL


#Region "for new version"
    ''' <summary>
    ''' Lists TV display devices with the user groups mapped to them, for one hospital code and,
    ''' when UgCode is not 0, for one group key, sorted by USER_GROUP name. All joins are inner
    ''' joins, so a mapping is dropped when its group, device or hospital row is absent.
    ''' </summary>
    Public Function GetDeviceUserGroupMapping(ByVal mhCode As String, Optional ByVal UgCode As Integer = 0) As DataTable
        Dim _appSetting As New AppSettings
        Dim _sqlCon = New OleDbConnection
        Dim _OleDbCommand = New OleDbCommand

        Dim _DtbResult = New DataTable
        Dim sSql As String = ""
        Dim sWhere As String = ""
        Dim sAmons As String = ""
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' These are comma joins: the WHERE conditions below are the join keys, linking mapping
            ' to group by UG_KEY=GRP_KEY, mapping to device by TDN_SLNO, and device to hospital by
            ' MH_CODE.
            sSql = "SELECT MULTIHOSPITAL.MH_CODE, " _
                & "  MULTIHOSPITAL.MHC_DESC, " _
                & "  TVDISPLAYDEVICE.TDC_SHORTCODE, " _
                & "  USER_GROUP.USER_GROUP, " _
                & "  TVDISPLAYUSERGROUPMAPPING.TDN_SLNO, " _
                    & "  TVDISPLAYUSERGROUPMAPPING.UG_KEY,TVDISPLAYUSERGROUPMAPPING.TDC_STATUS " _
                    & " FROM TVDISPLAYUSERGROUPMAPPING, " _
                & "  TVDISPLAYDEVICE, " _
                & "  USER_GROUP, " _
                & "  MULTIHOSPITAL " _
                & "WHERE TVDISPLAYUSERGROUPMAPPING.UG_KEY=USER_GROUP.GRP_KEY " _
                & "AND TVDISPLAYUSERGROUPMAPPING.TDN_SLNO=TVDISPLAYDEVICE.TDN_SLNO " _
                            & "AND TVDISPLAYDEVICE.MH_CODE           =MULTIHOSPITAL.MH_CODE "

            ' UgCode 0, the default, means all groups; any other value is concatenated into the
            ' SQL as a number, so 12 adds "UG_KEY =12".
            If UgCode <> 0 Then
                sSql = sSql _
                        & "AND TVDISPLAYUSERGROUPMAPPING.UG_KEY           =" & UgCode & " "
            End If

            sSql = sSql & " AND  TVDISPLAYDEVICE.MH_CODE =? "
            ' A Nothing mhCode is bound as an empty string; this is the only '?' in the statement.
            _OleDbCommand.Parameters.AddWithValue("?", If(mhCode, ""))

            sSql = sSql _
                & "ORDER BY USER_GROUP.USER_GROUP ASC"

            _OleDbCommand.CommandText = sSql

            ' DataTable.Load reads every row and takes its column names from the reader, so
            ' callers see the SELECT column names and aliases.
            Using RsltSet As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DtbResult.Load(RsltSet)
            End Using

            _sqlCon.Close()

            Return _DtbResult

        Catch ex As Exception
            ' Logs the declaring class and method names, the exception message and the current
            ' request's RawUrl; every catch block in this class uses this same pattern.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()


        End Try
    End Function

    ''' <summary>
    ''' Returns pharmacy bills with outlet, counter, doctor, billing user, patient and dispensing
    ''' details for a date range, newest bill date first and then by bill number. The hospital code
    ''' is not an argument: it is read from the session value HoCode. Every other filter is optional
    ''' and is appended only when given, each adding its '?' in the same order as its placeholder in
    ''' the text.
    ''' </summary>
    Public Function GetPharmacyDispensingDetl(Optional ByVal Fromdate As Date = Nothing, _
                                               Optional ByVal Todate As Date = Nothing, _
                                               Optional ByVal billno As String = "",
                                              Optional ByVal oucode As String = "", _
                                               Optional ByVal sCallfrom As String = "", _
                                              Optional ByVal sPtNo As String = "", _
                                              Optional ByVal sPatientName As String = "", _
                                               Optional ByVal sStatus As String = "") As DataTable
        Dim _appSetting As New AppSettings
        Dim _sqlCon = New OleDbConnection
        Dim _OleDbCommand = New OleDbCommand
        Dim _DtbResult = New DataTable
        Dim sSql As String = ""
        Dim sWhere As String = ""
        Dim sAmons As String = ""
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon



            sSql = ""

            ' BMN_NETAMT is recomputed as the net amount plus four tax columns, each null read as
            ' 0, so 100 + null + 5 + 0 + 2.5 gives 107.5. The indured column is 'N' when sc_code
            ' is null and 'Y' otherwise. BMC_DISPENSEUSER shows usc_realname, falling back to
            ' usc_name. The (+) marks OUTLET and PHCOUNTER as optional outer joins, while users
            ' and doctor are inner joins that drop bills lacking those rows.
            sSql = "SELECT PBILLMAST.OU_CODE,OUTLET.OUC_DESC OUC_DESC, " _
                   & "  PBILLMAST.BM_NO,NVL(PBILLMAST.BMN_BILLTOCKEN,0)BMN_BILLTOCKEN, " _
                   & "  PBILLMAST.PC_CNTRCODE, PHCOUNTER.PCC_DESC  CNC_DESC," _
                   & "  PBILLMAST.BMD_DATE, " _
                 & "  PBILLMAST.BMC_CACR, " _
                 & "  PBILLMAST.BMC_IPOP, " _
                  & "  PBILLMAST.PT_NO, " _
                 & "  initcap(PBILLMAST.HOC_PTNAME)PTC_NAME, " _
                 & "  initcap(doctor.doc_name)DOC_NAME, " _
                 & "  PBILLMAST.PTC_SEX," _
                 & "  PBILLMAST.BMN_GRAMT, " _
                 & "  PBILLMAST.BMN_NETAMT + NVL(BMN_SALETAXCH,0) + NVL(BMN_CESSCH,0) + NVL(BMN_SALETAXCR,0) + NVL(BMN_CESSCR, 0) BMN_NETAMT , " _
                 & "  PBILLMAST.BMC_CANCEL, " _
                 & "  PBILLMAST.BMC_SLNO, " _
                 & "  initcap(users.usc_name)USC_NAME, " _
                 & "  DECODE(NVL(PBILLMAST.sc_code,'-'),'-','N','Y') indured, " _
                 & "  pbillmast.bmc_remark," _
                 & "     PATIENT.PTN_YEARAGE,PATIENT.PTC_LOADD1,PATIENT.PTC_LOADD2,PATIENT.PTC_LOADD3,PATIENT.PTC_PATIENTIMAGENAME," _
                    & "  (select nvl(usc_realname,usc_name) from users where us_code=PBILLMAST.BMC_DISPENSEUSER) BMC_DISPENSEUSER ,to_char(PBILLMAST.BMD_DISPENSETIME,'dd/MM/yyyy HH:MI:SS AM') BMD_DISPENSETIME " _
                 & "    FROM PBILLMAST,OUTLET,PHCOUNTER, " _
                 & "  doctor, " _
                 & "  users,PATIENT " _
                 & "WHERE PBILLMAST.us_code =users.us_code " _
                 & "AND PBILLMAST.do_code   =doctor.do_code " _
                 & "    AND  ( OUTLET.OU_CODE(+) = PBILLMAST.OU_CODE ) " _
                & "    AND  ( PHCOUNTER.PC_CNTRCODE(+) = PBILLMAST.PC_CNTRCODE ) " _
                 & "AND PBILLMAST.ou_code  IN " _
                 & "  (SELECT OU_CODE FROM OUTLET WHERE ouc_status ='Y' " _
                 & "  ) "

            ' This parameter is added first because it is the first '?' in the text. The outlet
            ' must also pass the active-outlet subquery above, so an inactive outlet code returns
            ' no rows.
            If oucode <> "" Then
                sSql = sSql & "  AND PBILLMAST.ou_code=?"
                _OleDbCommand.Parameters.AddWithValue("?", oucode.Trim)
            End If

            sSql = sSql & "  AND PBILLMAST.PC_CNTRCODE IN " _
                & "  (SELECT PC_CNTRCODE FROM PHCOUNTER WHERE PHCOUNTER.PCC_STATUS = 'Y' " _
                & "  ) "
            ' Any caller other than "PB" sees only bills with a positive token number, with a null
            ' token counted as 0.
            If sCallfrom <> "PB" Then
                sSql = sSql & "  and NVL(PBILLMAST.BMN_BILLTOCKEN,0)>0 "
            End If
            ' "P" keeps bills whose BMC_DISPENSED is 'N' or null, and "C" keeps those marked 'Y';
            ' any other value leaves dispensing status unfiltered.
            If sStatus = "P" Then
                sSql = sSql & "  and NVL(PBILLMAST.BMC_DISPENSED,'N')='N' "
            ElseIf sStatus = "C" Then
                sSql = sSql & "  and NVL(PBILLMAST.BMC_DISPENSED,'N')='Y' "
            End If
            ' Both bounds compare TRUNC(bmd_date), so the range covers whole days inclusively: the
            ' same from and to day returns every bill of that day, whatever its time. The dates
            ' are inlined as text that TO_DATE parses as dd/MM/yyyy, so GetDateString has to
            ' produce that layout.
            sSql = sSql & "  AND TRUNC (PBILLMAST.bmd_date)>= TO_DATE ('" & _genFun.GetDateString(Fromdate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            sSql = sSql & "  AND TRUNC (PBILLMAST.bmd_date) <= TO_DATE ('" & _genFun.GetDateString(Todate, "dd/MM/yyyy") & "', 'dd/MM/yyyy') "
            sSql = sSql & "   and PBILLMAST.MH_CODE=? "
            ' The hospital filter always applies and comes from the session, so this method needs
            ' a current HttpContext with a session.
            _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

            If billno.Trim.Length > 0 Then
                sSql = sSql & "  and PBILLMAST.BM_NO=?"
                _OleDbCommand.Parameters.AddWithValue("?", billno.Trim)
            End If
            If sPtNo.Trim.Length > 0 Then
                sSql = sSql & "  and PBILLMAST.PT_NO=?"
                _OleDbCommand.Parameters.AddWithValue("?", sPtNo.Trim)
            End If
            If sPatientName.Trim.Length > 0 Then
                ' This is a case-insensitive substring match because both sides are upper-cased:
                ' "ann" matches a stored "Joanna".
                sSql = sSql & "  and upper(PBILLMAST.HOC_PTNAME) like '%' || ? || '%'"
                _OleDbCommand.Parameters.AddWithValue("?", sPatientName.Trim.ToUpper)
            End If

            ' This outer join to PATIENT keeps bills that have no patient row, returning them with
            ' null age, address and image columns. Its position at the end of the WHERE clause
            ' does not change the result.
            sSql = sSql & "    AND PATIENT.PT_NO(+) =PBILLMAST.PT_NO"
            sSql = sSql & "   ORDER BY bmd_date DESC, " _
                & "  bm_no "
            _OleDbCommand.CommandText = sSql

            Using RsltSet As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DtbResult.Load(RsltSet)
            End Using

            _sqlCon.Close()
            Return _DtbResult


        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Computes the next token number for today: one more than the highest TTN_TOKEN whose TTD_DATE
    ''' equals TRUNC(SYSDATE) for the hospital code, or 1 when there is none. The query only reads
    ''' tvautotokens, so two calls with no token stored in between return the same number. It
    ''' returns 0 on error, a value no successful run can produce.
    ''' </summary>
    Public Function getNextToken(ByVal tknType As String, ByVal mh_code As String, Optional ByVal tknGenType As String = "") As Integer
        Dim _appSetting As New AppSettings
        Dim _sqlCon = New OleDbConnection
        Dim _OleDbCommand = New OleDbCommand
        Dim sSql As String = ""
        Dim nNewTokenNo As Integer = 0
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' "SVI", in any case, counts BR, RV and NR tokens as one shared sequence and ignores
            ' tknType, so a BR maximum of 4 and an RV maximum of 9 give 10. Otherwise only rows of
            ' type tknType are counted.
            If tknGenType <> "" And tknGenType.ToUpper = "SVI" Then
                ' TTD_DATE is compared by equality with today's midnight, so only rows stored with
                ' a truncated date are counted.
                sSql = sSql & "  SELECT NVL(MAX(tvautotokens.TTN_TOKEN),0)+1    FROM tvautotokens WHERE tvautotokens.TTD_DATE = TRUNC(SYSDATE) and tvautotokens.TTC_TYPE IN ('BR','RV','NR') AND MH_CODE=?"
                _OleDbCommand.Parameters.AddWithValue("?", If(mh_code, ""))
            Else
                sSql = sSql & "  SELECT NVL(MAX(tvautotokens.TTN_TOKEN),0)+1    FROM tvautotokens WHERE tvautotokens.TTD_DATE = TRUNC(SYSDATE) and tvautotokens.TTC_TYPE=? AND MH_CODE=?"
                _OleDbCommand.Parameters.AddWithValue("?", If(tknType, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(mh_code, ""))
            End If

            _OleDbCommand.CommandText = sSql
            ' NVL guarantees one non-null number, so CInt never receives DBNull; with tokens 1 to
            ' 7 stored today the result is 8.
            nNewTokenNo = CInt(_OleDbCommand.ExecuteScalar)
            _sqlCon.Close()
            Return nNewTokenNo

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Lists room-to-outlet-and-counter mappings for one hospital, or a single mapping when TmnSlNo
    ''' is given, with the room display name, outlet and counter descriptions and the hospital name.
    ''' It declares no connection, command or AppSettings of its own and works on _sqlCon,
    ''' _OleDbCommand and _appSetting.
    ''' </summary>
    Public Function GetRoomPharmacyMapping(ByVal MhCode As String, Optional ByVal TmnSlNo As String = "") As DataTable
        Dim _DtbResult = New DataTable
        Dim sSql As String = ""
        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Clears any parameters an earlier use of _OleDbCommand left behind, so the '?' list
            ' starts with this statement's first placeholder.
            _OleDbCommand.Parameters.Clear()

            ' All joins are inner joins, so a mapping whose room, outlet, counter or hospital row
            ' is missing is left out. There is no ORDER BY, so the database decides the row order.
            sSql = "SELECT TVDISPROOMMAPPING.TRN_SLNO,TVPATCALLROOMS.TRC_DISPLAYNAME, " _
                & "  TVDISPROOMMAPPING.TMN_SLNO, " _
                & "  TVDISPROOMMAPPING.MH_CODE, " _
                & "  TVDISPROOMMAPPING.OU_CODE,OUTLET.OUC_DESC OUC_DESC, " _
                & "  TVDISPROOMMAPPING.CN_CODE,PHCOUNTER.PCC_DESC  CNC_DESC, " _
                & "   multihospital.mhc_desc  " _
                & "  FROM TVDispRoomMapping,OUTLET, " _
                & "  PHCOUNTER,multihospital,TVPATCALLROOMS " _
                & " WHERE TVDISPROOMMAPPING.TRN_SLNO=TVPATCALLROOMS.TRN_SLNO " _
                & " AND TVDISPROOMMAPPING.OU_CODE   =OUTLET.OU_CODE " _
                & " AND TVDISPROOMMAPPING.CN_CODE   =PHCOUNTER.PC_CNTRCODE " _
                & " and TVDISPROOMMAPPING.MH_CODE=multihospital.mh_code"

            sSql = sSql & " AND TVDISPROOMMAPPING.MH_CODE   =? "
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))

            ' A Nothing or empty TmnSlNo returns every mapping for the hospital; any other value
            ' adds the second '?'.
            If Not IsNothing(TmnSlNo) And TmnSlNo <> "" Then
                sSql = sSql & " and TMN_SLNO=?"
                _OleDbCommand.Parameters.AddWithValue("?", TmnSlNo)
            End If

            _OleDbCommand.CommandText = sSql

            Using RsltSet As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DtbResult.Load(RsltSet)
            End Using

            Return _DtbResult

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates one TVDispRoomMapping row from the DTO inside a single transaction,
    ''' returning True after commit and False after rollback. A positive TmnSlNo updates that row
    ''' and writes an APPLOG entry with action 'M'. Otherwise a new row gets the next serial number,
    ''' and no APPLOG entry is written.
    ''' </summary>
    Public Function SavePharmacyMapping(ByVal _TVDispRooms As TVDisplayRoomsMappingDto) As Boolean
        Dim _appSetting As New AppSettings
        Dim _sqlCon = New OleDbConnection
        Dim _OleDbCommand = New OleDbCommand
        Dim _OleDbTrans As OleDbTransaction
        Dim nResult As Integer = 0
        Dim sSql As String = ""

        ' The connection and transaction are opened before Try, so a failure here reaches the
        ' caller as an exception instead of a False return.
        _sqlCon.ConnectionString = _appSetting.GetConnectionString
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        _OleDbTrans = _sqlCon.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTrans
        nResult = 0
        Try

            ' The comparison's Boolean passes through Trim as the text "True" or "False" and is
            ' converted back for If, so the branch still follows TmnSlNo > 0.
            If Trim(_TVDispRooms.TmnSlNo > 0) Then


                sSql = ""


                sSql = "UPDATE TVDispRoomMapping " _
                 & "SET TRN_SLNO=?," _
                  & "US_CODE=?," _
                & "OU_CODE= ?," _
                & "RMD_EDDATE= sysdate, " _
                & "MH_CODE=?," _
                & "CN_CODE=?," _
                    & "TDC_OPTYPE=?"

                sSql = sSql & " WHERE TMN_SLNO=?"

                _OleDbCommand.CommandText = sSql
                ' Parameters are added in SET order, followed by the WHERE key. TrnSlNo and
                ' TmnSlNo are sent as strings; every other value is sent with Nothing replaced by
                ' an empty string.
                _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(_TVDispRooms.TrnSlNo))
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.UserCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.OuCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.MhCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.CnCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.OPTYPE, ""))
                _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(_TVDispRooms.TmnSlNo))

                _OleDbCommand.ExecuteNonQuery()

                'AppLog
                sSql = " INSERT INTO APPLOG ( " _
                      & "   APC_MODULE,APD_DATE," _
                      & "   APC_DOCNO,APD_DOCDATE,APC_TYPE," _
                      & "   APC_ACTION," _
                      & "   US_CODE" _
                      & "   )  " _
                      & "VALUES (" _
                      & " 'TV', " _
                      & " SYSDATE, " _
                      & " ?, " _
                      & " SYSDATE , " _
                      & " 'TV PHAR MAP', " _
                      & " 'M', " _
                      & " ?" _
                      & " ) "
                ' Logs the change under module 'TV', type 'TV PHAR MAP' and action 'M', with
                ' TrnSlNo as the document number. The parameters are cleared first; otherwise the
                ' update's seven parameters would be bound ahead of these two.
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(_TVDispRooms.TrnSlNo))
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.UserCode, ""))
                _OleDbCommand.ExecuteNonQuery()

            Else
                sSql = ""
                ' The new serial is the table-wide maximum plus one, not a per-hospital maximum:
                ' an empty table gives 0 + 1 = 1, and a maximum of 41 gives 42. The value is
                ' written into the INSERT text as a literal rather than bound as a parameter.
                sSql = "select NVL(MAX(TMN_SLNO),0) from TVDispRoomMapping"
                _OleDbCommand.CommandText = sSql
                nResult = _OleDbCommand.ExecuteScalar + 1


                sSql = "INSERT INTO TVDispRoomMapping(TMN_SLNO , " _
                     & "    MH_CODE , " _
                     & "    TRN_SLNO , " _
                     & "    OU_CODE, " _
                     & "   CN_CODE," _
                     & "    US_CODE , " _
                     & "    RMD_EDDATE, " _
                     & "    TDC_OPTYPE) " _
                     & "  VALUES ( " _
                     & " " & nResult & ", " _
                     & " ?, " _
                     & " ?, " _
                     & " ?, " _
                     & " ?, " _
                     & " ? ," _
                     & " sysdate," _
                     & " ?) "


                _OleDbCommand.CommandText = sSql
                _OleDbCommand.Parameters.Clear()
                ' Parameter order follows the column list after TMN_SLNO: MH_CODE, TRN_SLNO,
                ' OU_CODE, CN_CODE, US_CODE, then TDC_OPTYPE. RMD_EDDATE takes sysdate directly
                ' and uses no parameter.
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.MhCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", Convert.ToString(_TVDispRooms.TrnSlNo))
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.OuCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.CnCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.UserCode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(_TVDispRooms.OPTYPE, ""))

                _OleDbCommand.ExecuteNonQuery()


            End If
            ' The commit covers every statement run in the chosen branch, so an update and its log
            ' entry are kept or discarded together.
            _OleDbTrans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            _OleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                        & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function

    ' Delete Pharmacy Counter Mapping 
    Public Function DeletePharmacyMapping(ByVal TmnSlNo As String, ByVal MhCode As String, Optional ByVal sUsCode As String = "") As Boolean
        ' Deletes a mapping only when both TmnSlNo and MhCode match, then logs action 'D' with
        ' TmnSlNo as the document number and sUsCode as the user, all in one transaction. The
        ' affected-row count is not checked, so a call that matches no row still writes the log
        ' entry and returns True.
        Dim _appSetting As New AppSettings
        Dim _sqlCon = New OleDbConnection
        Dim _OleDbCommand = New OleDbCommand
        Dim _OleDbTrans As OleDbTransaction
        Dim sSql As String = ""

        _sqlCon.ConnectionString = _appSetting.GetConnectionString
        _sqlCon.Open()
        _OleDbCommand.Connection = _sqlCon
        _OleDbTrans = _sqlCon.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTrans

        Try

            sSql = "DELETE FROM TVDispRoomMapping WHERE TMN_SLNO=? and MH_CODE=?"
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("?", If(TmnSlNo, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            _OleDbCommand.ExecuteNonQuery()
            'AppLog
            sSql = " INSERT INTO APPLOG ( " _
                  & "   APC_MODULE,APD_DATE," _
                  & "   APC_DOCNO,APD_DOCDATE,APC_TYPE," _
                  & "   APC_ACTION," _
                  & "   US_CODE" _
                  & "   )  " _
                  & "VALUES (" _
                  & " 'TV', " _
                  & " SYSDATE, " _
                  & " ?, " _
                  & " SYSDATE , " _
                  & " 'TV PHAR MAP', " _
                  & " 'D', " _
                  & " ?" _
                  & " ) "
            _OleDbCommand.CommandText = sSql
            ' The parameters are cleared so that the delete's two parameters are not bound ahead
            ' of these two.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(TmnSlNo, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(sUsCode, ""))
            _OleDbCommand.ExecuteNonQuery()
            _OleDbTrans.Commit()
            _sqlCon.Close()
            Return True

        Catch ex As Exception
            _OleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                       & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns the code and description of active outlets for one hospital that appear in Pharmacy
    ''' and whose description contains SearchVal, ignoring case. The result is capped at 50 rows
    ''' sorted by description.
    ''' </summary>
    Public Function GetOutlet(ByVal HoCode As String, Optional ByVal SearchVal As String = "") As DataTable

        Dim _DtbResult = New DataTable
        Dim _appSetting As New AppSettings
        Dim _sqlCon = New OleDbConnection
        Dim _OleDbCommand = New OleDbCommand
        Dim sSql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sSql = ""

            sSql = " SELECT OUTLET.OU_CODE,  OUTLET.OUC_DESC"

            sSql = sSql & "  FROM OUTLET "
            ' NVL makes a null status count as inactive.
            sSql = sSql & " WHERE NVL(OUTLET.OUC_STATUS,'N')='Y' "
            sSql = sSql & "    and OUTLET.OUC_MHCODE=?"
            _OleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            sSql = sSql & "   AND OUTLET.OU_CODE IN(select DISTINCT ou_code from Pharmacy) "


            ' The placeholders run HoCode then SearchVal, which matches the order in which the
            ' parameters are added.
            sSql = sSql & "  AND UPPER (OUTLET.OUC_DESC) LIKE '%' || ? || '%' "
            _OleDbCommand.Parameters.AddWithValue("?", If(SearchVal, "").ToUpper)
            sSql = sSql & "  ORDER BY OUC_DESC ASC "
            ' The row limit wraps the ordered query because Oracle assigns ROWNUM before ORDER BY
            ' within the same query block; wrapped this way, the 50 rows kept are the first 50 by
            ' description.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = sSql

            Using RsltSet As OleDbDataReader = _OleDbCommand.ExecuteReader

                _DtbResult.Load(RsltSet)

            End Using

            Return _DtbResult

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                         & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns the code and description of active pharmacy counters for one hospital whose
    ''' description contains SearchVal, ignoring case. There is no row cap and no ORDER BY. The
    ''' columns are aliased CN_CODE and CNC_DESC, the names GetRoomPharmacyMapping also uses for its
    ''' counter columns.
    ''' </summary>
    Public Function GetPharmacyCounter(ByVal HoCode As String, Optional ByVal SearchVal As String = "") As DataTable

        Dim _DtbResult = New DataTable
        Dim _appSetting As New AppSettings
        Dim _sqlCon = New OleDbConnection
        Dim _OleDbCommand = New OleDbCommand
        Dim sSql As String = ""

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sSql = ""

            ' The parenthesis opened in this WHERE clause closes after pcc_mhcode below, so any
            ' edit must keep both ends in place.
            sSql = sSql & "SELECT PHCOUNTER.PC_CNTRCODE CN_CODE, " _
                 & "  PHCOUNTER.PCC_DESC  CNC_DESC" _
                 & "   FROM PHCOUNTER" _
                 & "  WHERE ( PHCOUNTER.PCC_STATUS = 'Y' "
            sSql = sSql & "  AND UPPER (PHCOUNTER.PCC_DESC) LIKE '%' || ? || '%' "
            ' The search text is bound before HoCode because its '?' comes first in the text;
            ' swapping the two AddWithValue lines would swap the two filters.
            _OleDbCommand.Parameters.AddWithValue("?", If(SearchVal, "").ToUpper)
            sSql = sSql & "    AND pcc_mhcode=?)"
            _OleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))

            _OleDbCommand.CommandText = sSql

            Using RsltSet As OleDbDataReader = _OleDbCommand.ExecuteReader

                _DtbResult.Load(RsltSet)

            End Using

            Return _DtbResult

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                                         & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function

#End Region

End Class
#End Region
