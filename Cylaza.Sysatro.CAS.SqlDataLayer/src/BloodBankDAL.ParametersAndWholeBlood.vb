' Reads and writes blood bank data over OLE DB: the bank-wide parameter settings, the default
' bleeding type, the bag type list, the patient admission check, the next donor ID and the
' whole-blood and component stock lists. Each method opens its own connection from
' AppSettings.GetConnectionString, binds values to positional "?" placeholders, and disposes the
' command and connection in Finally. SaveParameter is the only writer, and it runs its statements
' inside one transaction. On an exception, each method logs through AppSettings.SaveTextToFile,
' which reads HttpContext.Current, so these methods need a live web request. It then returns False
' or Nothing instead of rethrowing.
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class BloodBankDAL

    ''' <summary>
    ''' Saving Parameter Setting
    ''' </summary>
    Public Function SaveParameter(ByVal BBParamDTO As BloodBankParamSetingDTO, ByVal MHCODE As String) As Boolean

        Dim oAppSett As New AppSettings
        Dim Con As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim Trans As OleDb.OleDbTransaction
        Dim Strsql As String = String.Empty

        ' Opening the connection and starting the transaction happen before the Try, so a failure
        ' here reaches the caller as an exception rather than as a False return.
        Con.ConnectionString = oAppSett.GetConnectionString()
        Con.Open()
        Cmd.Connection = Con
        Trans = Con.BeginTransaction()
        Cmd.Transaction = Trans

        Try


            ' OleDb binds parameters by position, not by name, so every AddWithValue below must
            ' run in the same order as its "?" appears in Strsql; moving a SET line without its
            ' AddWithValue shifts every later value into the wrong column.
            With BBParamDTO 'Updating

                ' The UPDATE has no WHERE clause, so every row of BLOODBANKPARAMETER receives
                ' these values. Numeric settings are concatenated straight into the text, while
                ' the text settings are bound as parameters.
                Strsql = "Update BLOODBANKPARAMETER set "
                Strsql = Strsql + "  BLC_POSDAYS    = " & .PositveExpiryDays & "          ,"
                Strsql = Strsql + "    BLC_NEGDAYS         = " & .NegativeExpiryDays & "     ,"
                Strsql = Strsql + "    BSN_SBPU                = " & .SBPUpperLimit & " ,"
                Strsql = Strsql + "    BSN_DBPU                   = " & .DBPUpperLimit & "  ,"
                Strsql = Strsql + "    BSN_SBPL                   = " & .SBPLowerLimit & "  ,"
                Strsql = Strsql + "    BSN_DBPL                   = " & .DBPLowerLimit & "  ,"
                Strsql = Strsql + "    BSN_HAEMO                  = " & .HaemoLower & "  ,"
                Strsql = Strsql + "    BSN_HAEMO_UPPER            = " & .HaemoUpper & "  ,"
                Strsql = Strsql + "    BSN_TEMP                   = " & .Temprature & "  ,"
                Strsql = Strsql + "    MW45TO55BV                 = " & .MaleWeigthBetwee45and55 & "  ,"
                Strsql = Strsql + "    MWABOVE55BV                = " & .MaleWeigthAbove55 & "  ,"
                Strsql = Strsql + "    FWABOVE45BV                = " & .FemaleWeigthAbove45 & "  ,"
                ' The five flag settings are trimmed before binding; a Nothing in any of them
                ' throws here and takes the rollback path.
                Strsql = Strsql + "    BLC_DEFAULTBLEEDINGTYPE    = ?,   "
                Cmd.Parameters.AddWithValue("?", .DefaultBledType.Trim())
                Strsql = Strsql + "    BLC_COMPONENTISSUEASSERVICE = ?,   "
                Cmd.Parameters.AddWithValue("?", .ComponentIssueAsService.Trim())
                Strsql = Strsql + "    BLC_ENABLEDETAILEDTRANFUSE = ?,   "
                Cmd.Parameters.AddWithValue("?", .DetailedTranfuseEnable.Trim())
                Strsql = Strsql + "    BLC_ALLOWMULTIVITALS = ?, "
                Cmd.Parameters.AddWithValue("?", .MultiTransEnable.Trim())
                Strsql = Strsql + "    BLC_MARKEDLABTECH  = ?, "
                Cmd.Parameters.AddWithValue("?", .ShowOnluMarkedTechi.Trim())
                Dim lObjSettings As New SettingsDAL
                ' MHC_DEFBBOUCODE is written only for a non-central hospital, with its placeholder
                ' and value added together. A central hospital keeps its default counters in
                ' BBDEFAULTBIILLCOUNTERS instead; they are written after the update.
                If lObjSettings.GetHospitalSettings("").CentralHospital = False Then
                    Strsql = Strsql + "    MHC_DEFBBOUCODE = ?,   "
                    Cmd.Parameters.AddWithValue("?", .DefaultBBCounter.Trim())
                End If

                ' Age and weight limits are inlined the same way as the limits above. The
                ' string-valued settings below fall back to an empty string when they are Nothing.
                Strsql = Strsql + "    BSN_MINAGE = " & .MinAge & ",   "
                Strsql = Strsql + "    BSN_MAXAGE = " & .MaxAge & ",   "
                Strsql = Strsql + "    BSN_WEIGHT = " & .MinWeight & ",   "
                Strsql = Strsql + "    BSC_BAGGENTYPE = ? ,"
                Cmd.Parameters.AddWithValue("?", If(.BagGenerationType, ""))
                Strsql = Strsql + "    BSC_DISEASEFROMMASTER = ?, "
                Cmd.Parameters.AddWithValue("?", If(.Infectionstypes, ""))
                Strsql = Strsql + "    Bsc_Opcncode = ?,"
                Cmd.Parameters.AddWithValue("?", If(.Opcncode, ""))
                Strsql = Strsql + "    Bsc_Ptcode = ?, "
                Cmd.Parameters.AddWithValue("?", If(.Ptcode, ""))
                ' The last SET item has no trailing comma, so the statement ends correctly whether
                ' or not the conditional counter column was added above.
                Strsql = Strsql + "    Bsc_Otpindonorreg = ? "
                Cmd.Parameters.AddWithValue("?", If(.Otpindonorreg, ""))

                Cmd.CommandText = Strsql
                Cmd.ExecuteNonQuery()
                Dim lobjSettings1 As New SettingsDAL
                ' The hospital setting is read a second time here. The counter table is replaced
                ' only for a central hospital with at least one outlet in the list; an empty list
                ' leaves the existing rows untouched.
                If lobjSettings1.GetHospitalSettings("").CentralHospital = True Then
                    If .HsptlOutlts.Count > 0 Then
                        Dim dto As Core.HsptlOutltDto
                        ' The delete removes every row, and the inserts then rebuild the list.
                        ' Both run in the same transaction as the update, so a failed insert rolls
                        ' back the delete as well. Parameters are cleared first because the
                        ' command still holds the update's values.
                        Strsql = "delete  BBDEFAULTBIILLCOUNTERS "
                        Cmd.Parameters.Clear()
                        Cmd.CommandText = Strsql
                        Cmd.ExecuteNonQuery()
                        ' For each outlet, the parameters are cleared and refilled, so each insert
                        ' binds exactly its own OU_CODE and MH_CODE pair.
                        For Each dto In .HsptlOutlts
                            Strsql = "insert into BBDEFAULTBIILLCOUNTERS(OU_CODE, MH_CODE) values(?, ?)"
                            Cmd.Parameters.Clear()
                            Cmd.Parameters.AddWithValue("?", If(dto.OUCODE, ""))
                            Cmd.Parameters.AddWithValue("?", If(dto.MHCODE, ""))
                            Cmd.CommandText = Strsql
                            Cmd.ExecuteNonQuery()
                        Next
                    End If
                End If


            End With

            ' The commit is reached only if every statement succeeded, so the parameter update and
            ' the counter replacement become visible together.
            Trans.Commit()
            Con.Close()
            Return True

        Catch ex As Exception
            ' The rollback undoes the update and any counter delete or insert already run. The
            ' caller sees only False; the exception detail goes to the log.
            Trans.Rollback()
            ' The log text combines the declaring type, the method name, the exception message and
            ' the current request's raw URL.
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Default Bleeding Type 
    ''' </summary>
    ''' <returns>Returns DataTable</returns>
    Public Function GetDefaultBleedingType(ByVal MHCODE As String) As DataTable

        Dim oAppSett As New AppSettings
        Dim Dt As New DataTable
        Dim Con As New System.Data.OleDb.OleDbConnection
        Dim Cmd As New System.Data.OleDb.OleDbCommand
        Dim CommandText As String = ""

        Try
            Con.ConnectionString = oAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            ' Joins the bleeding types to the parameter table on the stored default code and keeps
            ' only active types. The result is an empty table when no default is set or the
            ' default type is inactive.
            CommandText = "select T.BTC_TYPECODE, T.BTV_TYPENAME from BloodBankBleedingTypes T, bloodbankparameter P where T.BTC_TYPECODE=P.BLC_DEFAULTBLEEDINGTYPE and T.BTV_ACTIVESTATUS='Y'"

            Cmd.CommandText = CommandText
            ' DataTable.Load consumes the reader inside the Using block, so the table is filled
            ' before the reader closes and before Finally disposes the connection.
            Using reader As OleDb.OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(reader)
            End Using
            Return Dt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, rather than an empty table, signals a failure, so callers must check for it
            ' before reading rows.
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Bag Types
    ''' </summary>
    ''' <returns>Returns DataTable</returns>
    Public Function GetBagTypes(ByVal sWord As String) As DataTable

        Dim oAppSett As New AppSettings
        Dim Dt As New DataTable
        Dim Con As New System.Data.OleDb.OleDbConnection
        Dim Cmd As New System.Data.OleDb.OleDbCommand
        Dim CommandText As String = ""

        Try
            Con.ConnectionString = oAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            CommandText = "select B.BT_CODE, B.BTC_NAME from  BLOODBAGTYPE  B where B.BTC_STATUS='Y'"
            ' An empty sWord returns all active bag types. A Nothing sWord throws on Length inside
            ' the Try, so the method logs the error and returns Nothing.
            If sWord.Length > 0 Then
                ' Both sides are uppercased, and the search word is wrapped in wildcards, so the
                ' match is a case-insensitive contains; for example, "dou" matches a name
                ' containing "DOUBLE".
                CommandText = CommandText + " and upper(B.BTC_NAME) like '%' || ? || '%'"
                Cmd.Parameters.AddWithValue("?", sWord.Trim().ToUpper())
            End If
            ' The ORDER BY is appended after the optional filter so that it stays the final
            ' clause.
            CommandText = CommandText + " order by B.BTC_NAME"
            Cmd.CommandText = CommandText
            Using reader As OleDb.OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(reader)
            End Using
            Return Dt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Checking whether the respective Patient is still admitted.
    ''' </summary>
    ''' <returns>String</returns>
    Public Function ConfirmWhetherAdmitted(ByVal PTNO As String, ByVal MHCODE As String) As String

        Dim oAppSett As New AppSettings
        Dim Con As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim dReader As Data.OleDb.OleDbDataReader
        Dim CommandText As String = ""
        Dim IPNo As String = ""
        Dim IpOpStatus As String = ""

        Try

            Con.ConnectionString = oAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con


            ' find_admit_ipno returns the admission number when the patient is admitted; NVL turns
            ' its null result into 'N', so callers can test for "N" to mean not admitted.
            CommandText = "select nvl(find_admit_ipno(?,?),'N') IPOPSTATUS from dual"
            Cmd.Parameters.AddWithValue("?", If(PTNO, ""))
            ' The hospital code is read from the session key "HoCode", not from the MHCODE
            ' argument. A missing session value becomes an empty string.
            Cmd.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), ""))

            Cmd.CommandText = CommandText
            ' ExecuteScalar returns an Object, which is converted to a string on assignment.
            IPNo = Cmd.ExecuteScalar()

            Con.Close()

            Return IPNo

        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns Next Donor ID
    ''' </summary>
    ''' <returns>String</returns>
    Public Function GetNextDonorID(ByVal MHCODE As String, Optional ByVal donorIdYearly As Boolean = False, Optional ByVal donorIdPrefix As String = "") As String

        Dim oAppSett As New AppSettings
        Dim Con As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim dReader As Data.OleDb.OleDbDataReader
        Dim CommandText As String = ""
        Dim NextID As String = ""
        Dim MxDoNO As String = ""
        Dim lastNumber As String = ""

        Try

            Con.ConnectionString = oAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            ' In yearly mode, the ID is the optional prefix, then the two-digit year, then a
            ' four-digit serial read from the per-year counter table. This method only reads the
            ' counter and does not advance it.
            If donorIdYearly Then
                'suppose 17
                Dim currentYear As String = DateTime.Now.ToString("yy")
                If donorIdPrefix <> "" Then
                    currentYear = donorIdPrefix & currentYear 'it will become like M17
                End If

                ' The counter row is chosen by the database clock's four-digit year, while the
                ' year in the ID text comes from the web server's clock via DateTime.Now.
                CommandText = "select nvl(LAN_LASTSLNO,0) from LASTSLNOBLOODYEARLY where LNC_MODULE='BLD' and LNC_TRANS='BDR' and mh_code=? and la_year = to_char(sysdate, 'YYYY')"
                Cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
                Cmd.CommandText = CommandText
                ' With no matching row, ExecuteScalar returns Nothing, and the string receives
                ' Nothing.
                lastNumber = Cmd.ExecuteScalar()

                If (IsDBNull(lastNumber)) Then
                    If (IsNothing(lastNumber)) Then
                        If String.IsNullOrEmpty(lastNumber) Then
                            GoTo nonumber
                        End If
                    End If
                End If

                ' For example, with prefix "M", year "YY" and a stored counter of 41, this yields
                ' "MYY0042". The "0000" format pads to at least four digits, so a counter of 9999
                ' gives a five-digit serial, 10000.
                NextID = currentYear & (Convert.ToInt32(lastNumber) + 1).ToString("0000") ' formating of 1 will become like 0001 + 17 => 170001
                GoTo numbermade

nonumber:
                NextID = currentYear + "0001" ' for first time

numbermade:
            Else  'Run existing code
                ' The non-yearly ID is the highest numeric DNC_CODE for this hospital plus one.
                ' Codes containing a hyphen are excluded from the maximum, and an empty list gives
                ' 1 through NVL.
                CommandText = "select (nvl(max(to_number(DNC_CODE)),0)+1) NextID from DONORLIST where MH_CODE=? and DNC_CODE NOT LIKE '%-%'"
                Cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
                Cmd.CommandText = CommandText
                ' The numeric result of the query is converted to a string on assignment, so no
                ' zero padding is applied in this mode.
                NextID = Cmd.ExecuteScalar()
            End If

            Con.Close()

            Return NextID

        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing is returned on any failure, including a counter value that Convert.ToInt32
            ' cannot parse.
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Retrieve Bulk Whole blood
    ''' </summary>
    Public Function RetrieveBulkWholeBlood(ByVal EdtMode As Boolean, ByVal MHCODE As String) As DataTable

        Dim oAppSett As New AppSettings
        Dim Dt As New DataTable
        Dim Con As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim CommandText As String = ""
        Try
            Con.ConnectionString = oAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            ' Lists unissued, unexpired stock bags for one hospital. Their rows carry the bag
            ' numbers, segment, lot, rack, volume, bleed and expiry dates, and the master bag
            ' number.
            CommandText = "SELECT D.BCSD_HEADERCODE StockID, "
            CommandText = CommandText & "C.BCC_COMPONENTNAME ComponentName, "
            CommandText = CommandText & "D.BCSD_COMPONENT ComponentCode, "
            CommandText = CommandText & "G.BGC_ALIAS BloodGroupName, "
            CommandText = CommandText & "G.BG_CODE BloodGroupCode, "
            CommandText = CommandText & "H.BCSH_BLEEDCODE, "
            CommandText = CommandText & "D.BCSD_FINALBAGNO BagNo, "
            CommandText = CommandText & "D.BCSD_SEGMENTNO SegmentNo, "
            CommandText = CommandText & "D.BCSH_LOTNO LotNo, "
            CommandText = CommandText & "R.BBRC_RACKNAME Rack, "
            CommandText = CommandText & "D.BCSD_BLOODVOLUME Volume, "
            CommandText = CommandText & "   D.BCSD_BLEEDDATE BleededDate, "
            CommandText = CommandText & "  D.BCSH_EXPIRYDATE  ExpiryDate, "
            CommandText = CommandText & "D.BCSC_FINALBAGNOMAST MasterBag "
            CommandText = CommandText & "FROM BloodComponentStockDetail D, "
            CommandText = CommandText & "bloodcomponent C, "
            CommandText = CommandText & "BloodComponentStockheader H, "
            CommandText = CommandText & "BloodBankRacks R, "
            CommandText = CommandText & "BloodGroup G "
            CommandText = CommandText & "WHERE     H.BCSH_PROCESSCODE = D.BCSD_HEADERCODE "
            CommandText = CommandText & "AND D.BCSD_COMPONENT = C.BC_CODE "
            ' The (+) makes this an Oracle outer join on the rack, so a bag with no rack is still
            ' returned, with a null Rack.
            CommandText = CommandText & "AND R.BBRC_RACKID(+) = D.BCSD_RACKID "
            ' The expiry test compares whole days, so a bag that expires today is still listed.
            ' This is the only placeholder in the statement, so its single parameter binds to it.
            CommandText = CommandText & "AND G.BG_CODE=D.BCSH_BG_CODE and D.MH_CODE=? AND  TRUNC(D.BCSH_EXPIRYDATE) >=  TRUNC(SYSDATE) "
            Cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            ' In non-edit mode, the list is limited to whole-blood components from BS or OS
            ' headers that have passed OSOB screening. In edit mode, it takes every NS-category
            ' bag regardless of component or screening.
            If EdtMode = False Then
                CommandText = CommandText & "AND ( H.BCSH_CATEGORY = 'BS' OR H.BCSH_CATEGORY = 'OS') "
                CommandText = CommandText & "AND D.BCSH_OSOBSCREENING = 'Y' "
                CommandText = CommandText & "AND UPPER (C.BCC_COMPONENTNAME) LIKE '%WHOLE%'  "
            Else
                CommandText = CommandText & "AND ( H.BCSH_CATEGORY = 'NS') "
            End If
            ' Both modes return only bags whose issued status is 'N'.
            CommandText = CommandText & "AND D.BCSD_ISSUEDSTATUS = 'N' "
            Cmd.CommandText = CommandText

            Using reader As OleDb.OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(reader)
            End Using
            Return Dt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Getting Data For Whole Blood Seperated Component
    ''' </summary>
    ''' <returns>DataTable</returns>
    Public Function GetWholeBloodSeperatedComponents(Optional ByVal ProcessCode As String = "", Optional ByVal BleedCode As String = "", Optional ByVal BloodGroup As String = "", Optional ByVal WholeBloodBagNo As String = "", Optional ByVal Component As String = "", Optional ByVal ComponentBloodBagNo As String = "", Optional ByVal LabTechnican As String = "", Optional ByVal MHCODE As String = "") As DataTable


        Dim oAppSett As New AppSettings
        Dim Dt As New DataTable
        Dim Con As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim CommandText As String = ""

        Try
            Con.ConnectionString = oAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con

            ' Lists component bags separated from a whole-blood master bag, for one hospital. Only
            ' components that are unissued and unexpired are included, and only when their master
            ' bag's status is 'M'.
            CommandText = "SELECT CD.BCSD_HEADERCODE ProcessCode, "
            CommandText = CommandText & "CD.BCSD_SORTORDER SerialCode, "
            CommandText = CommandText & "G.BGC_ALIAS BloodGroup, "
            CommandText = CommandText & "CD.BCSC_FINALBAGNOMAST WholeBloodBagNo, "
            CommandText = CommandText & "CD.BCSC_HEADERCODEMAST MasterID, "
            ' RBC components are shown with their RBC type appended; for example, alias "RBC" with
            ' type name " packed cells " becomes "RBC (Packed Cells)". Every other component shows
            ' its alias unchanged.
            CommandText = CommandText & "DECODE ( "
            CommandText = CommandText & "CM.BCC_ALIAS, "
            CommandText = CommandText & "'RBC', "
            CommandText = CommandText & "   CM.BCC_ALIAS "
            CommandText = CommandText & "|| ' (' "
            CommandText = CommandText & "|| INITCAP (TRIM (BT.BRT_TYPENAME)) "
            CommandText = CommandText & "|| ')', "
            CommandText = CommandText & "CM.BCC_ALIAS) "
            CommandText = CommandText & "Component, "
            CommandText = CommandText & "CD.BCSD_FINALBAGNO ComponentBagNo, "
            CommandText = CommandText & "CD.BCSD_BLOODVOLUME BloodVolume, "
            CommandText = CommandText & "  TO_CHAR(CD.BCSH_EXPIRYDATE , 'dd/MM/yyyy') ExpiryDate, "
            CommandText = CommandText & "NVL (CD.BCSD_REMARKS, '--') Remarks, "
            CommandText = CommandText & " TO_CHAR (CH.BCSH_PROCESSDATE , 'dd/MM/yyyy') ProcessedDate, "
            CommandText = CommandText & "INITCAP (L.LTC_DESC) ProcessedBy, "
            CommandText = CommandText & "NVL (UPPER (R.BBRC_RACKNAME), '--') Rack, "
            ' This scalar subquery needs at most one detail row per final bag number; two matching
            ' rows make Oracle raise an error, and the method then returns Nothing.
            CommandText = CommandText & "(select BCSD_ISSUEDSTATUS from BloodComponentStockDetail where BCSD_FINALBAGNO=CD.BCSC_FINALBAGNOMAST) as  MASTBAGSTATUS "
            CommandText = CommandText & "FROM BloodComponentStockDetail CD, "
            CommandText = CommandText & "BloodComponent CM, "
            CommandText = CommandText & "BloodComponentStockHeader CH, "
            CommandText = CommandText & "BloodRBCTypes BT, "
            CommandText = CommandText & "LabTechnician L, "
            CommandText = CommandText & "BLOODGROUP G, "
            CommandText = CommandText & "BLOODBANKRACKS R "
            CommandText = CommandText & "WHERE     CD.BCSD_COMPONENT = CM.BC_CODE and CD.MH_CODE=? "
            ' The hospital parameter is added first because its placeholder comes first. Each
            ' optional filter below appends its placeholder and its value together, which keeps
            ' the positional order intact.
            Cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            CommandText = CommandText & "AND CH.BCSH_PROCESSCODE = CD.BCSD_HEADERCODE "
            ' BloodRBCTypes and the rack are outer-joined, so non-RBC components and bags without
            ' a rack are still returned. The lab technician and blood group joins are inner joins,
            ' so a header without a matching technician is dropped.
            CommandText = CommandText & "AND BT.BRT_TYPECODE(+) = CD.BCSD_TYPE "
            CommandText = CommandText & "AND L.LT_CODE = CH.BCSH_PROCESSBY "
            CommandText = CommandText & "AND G.BG_CODE = CD.BCSH_BG_CODE "
            CommandText = CommandText & "AND R.BBRC_RACKID(+) = CD.BCSD_RACKID AND CD.BCSD_ISSUEDSTATUS = 'N' "
            CommandText = CommandText & "AND CD.BCSC_FINALBAGNOMAST IS NOT NULL  AND  TRUNC(CD.BCSH_EXPIRYDATE) >=  TRUNC(SYSDATE) "
            ' Status 'M' on the master bag means partial component separation, as the status
            ' labels in BagTypesAccordingToStatus show, so components of fully separated masters
            ' ('F') are excluded.
            CommandText = CommandText & "AND (select BCSD_ISSUEDSTATUS from BloodComponentStockDetail where BCSD_FINALBAGNO=CD.BCSC_FINALBAGNOMAST) = 'M' "
            ' Every filter is an optional case-insensitive contains match that is skipped when
            ' empty. The defaults are empty strings, and passing Nothing throws on Length, which
            ' sends the method to its error path.
            If ProcessCode.Length > 0 Then
                CommandText = CommandText + " and upper(CD.BCSD_HEADERCODE) like '%' || ? || '%'"
                Cmd.Parameters.AddWithValue("?", ProcessCode.Trim().ToUpper())
            End If

            If BleedCode.Length > 0 Then
                CommandText = CommandText + " and upper(CH.BCSH_BLEEDCODE) like '%' || ? || '%'"
                Cmd.Parameters.AddWithValue("?", BleedCode.Trim().ToUpper())
            End If

            If BloodGroup.Length > 0 Then
                CommandText = CommandText + " and upper(G.BGC_ALIAS) like '%' || ? || '%'"
                Cmd.Parameters.AddWithValue("?", BloodGroup.Trim().ToUpper())
            End If

            If WholeBloodBagNo.Length > 0 Then
                CommandText = CommandText + " and upper(CD.BCSC_FINALBAGNOMAST) like '%' || ? || '%'"
                Cmd.Parameters.AddWithValue("?", WholeBloodBagNo.Trim().ToUpper())
            End If

            If Component.Length > 0 Then
                ' The component filter repeats the display DECODE, so a search such as "PACKED"
                ' matches the same text the Component column shows.
                CommandText = CommandText + " and upper(decode(CM.BCC_ALIAS,'RBC',CM.BCC_ALIAS||' ('||initcap(trim(BT.BRT_TYPENAME ))||')',CM.BCC_ALIAS)) like '%' || ? || '%'"
                Cmd.Parameters.AddWithValue("?", Component.Trim().ToUpper())
            End If

            If ComponentBloodBagNo.Length > 0 Then
                CommandText = CommandText + " and upper(CD.BCSD_FINALBAGNO) like '%' || ? || '%'"
                Cmd.Parameters.AddWithValue("?", ComponentBloodBagNo.Trim().ToUpper())
            End If

            If LabTechnican.Length > 0 Then
                CommandText = CommandText + " and upper(L.LTC_DESC) like '%' || ? || '%'"
                Cmd.Parameters.AddWithValue("?", LabTechnican.Trim().ToUpper())
            End If

            ' Rows are sorted by process code as a number, newest first, and then by the order of
            ' components within each process.
            CommandText = CommandText + "ORDER BY TO_NUMBER (CD.BCSD_HEADERCODE) DESC, CD.BCSD_SORTORDER ASC "
            Cmd.CommandText = CommandText

            Using reader As OleDb.OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(reader)
            End Using
            Return Dt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The Bag Types according to the status.
    ''' </summary>
    ''' <returns>Returns Datatable</returns>
    Public Function BagTypesAccordingToStatus(ByVal MHCODE As String) As DataTable

        Dim oAppSett As New AppSettings
        Dim Dt As New DataTable
        Dim Con As New OleDb.OleDbConnection
        Dim Cmd As New OleDb.OleDbCommand
        Dim CommandText As String = ""
        Try
            Con.ConnectionString = oAppSett.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con


            ' The outer query strips the first three characters of each label, its two-digit
            ' number and a space. For example, "02 Cross Matched Bags (Pending for Issue)" becomes
            ' "Cross Matched Bags (Pending for Issue)", while the numbered copy is kept for
            ' sorting.
            CommandText = "SELECT IDCODE, BAGTYPES BAGTYPESWITHLISTORDER, SUBSTR (BAGTYPES, 4) BAGTYPES "
            CommandText = CommandText & "FROM (SELECT DISTINCT "
            CommandText = CommandText & "D.BCSD_ISSUEDSTATUS IDcode, "
            ' Maps each issued-status code to a numbered label. Any code not in the list is shown
            ' as "10 Others".
            CommandText = CommandText & "DECODE ( "
            CommandText = CommandText & "D.BCSD_ISSUEDSTATUS, "
            CommandText = CommandText & "'A', '02 Cross Matched Bags (Pending for Issue)', "
            CommandText = CommandText & "'D', '06 Damaged Bags', "
            CommandText = CommandText & "'E', '08 Expired Bags', "
            CommandText = CommandText & "'F', '05 Component seperated from Whole Blood Bags (Bulk/Direct)', "
            CommandText = CommandText & "'M', '04 Partial Component Seperation from Whole Blood Bags (Bulk/Direct)', "
            CommandText = CommandText & "'N', '01 Ready to use/ Normal Bags', "
            CommandText = CommandText & "'U', '07 Unuseful Bags', "
            CommandText = CommandText & "'Y', '03 Issued Bags', "
            CommandText = CommandText & "'R', '09 Returned Bags', "
            CommandText = CommandText & "'10 Others') "
            CommandText = CommandText & "BagTypes "
            CommandText = CommandText & "FROM BloodComponentStockDetail D "
            ' Only statuses that occur on detail rows with non-null remarks for this hospital are
            ' listed, and DISTINCT gives one row per status code.
            CommandText = CommandText & "WHERE D.BCSD_REMARKS IS NOT NULL and D.MH_CODE=?) "
            Cmd.Parameters.AddWithValue("?", If(MHCODE, ""))
            ' Sorting by the second column, the numbered label, puts the list in the order 01
            ' through 10, because the two-digit prefixes sort correctly as text.
            CommandText = CommandText & "ORDER BY 2 ASC "
            Cmd.CommandText = CommandText

            Using reader As OleDb.OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(reader)
            End Using
            Return Dt
        Catch ex As Exception
            oAppSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function

End Class
