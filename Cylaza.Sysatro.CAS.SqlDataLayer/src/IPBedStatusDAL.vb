' Reads inpatient bed data through OLE DB using Oracle SQL (DECODE, NVL and (+) outer joins): ward
' bed occupancy with display colours, the patients tied to one bed, the active nursing stations of
' a site, and the sex recorded against a bed. Each method opens its own connection from
' AppSettings.GetConnectionString, builds the SQL text, and binds values to positional "?" markers
' in the order the markers appear. Results are loaded into a DataTable or read as a scalar. On any
' exception the method logs through AppSettings.SaveTextToFile and returns Nothing (the gender
' lookup returns its string instead). Finally disposes the command and connection, so no state is
' kept between calls.
Imports System.Data.OleDb

Public Class IPBedStatusDAL


    ''' <summary>
    ''' NSCode is a comma-separated list of station codes, either bare or individually quoted.
    ''' Filter is appended to the WHERE clause as raw text. ShowHold "Y" adds housekeeping hold
    ''' status. sType "N" makes the RTC_DESC column carry the station description.
    ''' </summary>
    Function GetBedStatus(Optional ByVal NSCode As String = "", Optional ByVal Filter As String = "", Optional ByVal ShowHold As String = "N", Optional ByVal sType As String = "") As DataTable
        Dim obj As New AppSettings

        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim cnSysatro As OleDbConnection = New OleDbConnection

        Dim strSql As String = ""
        Dim dtBedStatus As DataTable = New DataTable
        Try
            cnSysatro.ConnectionString = obj.GetConnectionString
            cnSysatro.Open()
            cmdToExecute.Connection = cnSysatro
            Dim nsCodeList As New System.Collections.Generic.List(Of String)
            If NSCode <> "" Then
                ' With no apostrophe anywhere, parts are kept untrimmed, so "W1, W2" yields " W2"
                ' with a leading space.
                If NSCode.IndexOf("'") < 0 Then
                    nsCodeList.AddRange(NSCode.Split(","c))
                Else
                    For Each part As String In NSCode.Split(","c)
                        Dim code As String = part.Trim()
                        If code.Length >= 2 AndAlso code.StartsWith("'") AndAlso code.EndsWith("'") Then
                            ' Strips the outer quotes and turns doubled quotes back into one, so
                            ' the input 'O''B' yields O'B. A part without both outer quotes is
                            ' kept as trimmed.
                            code = code.Substring(1, code.Length - 2).Replace("''", "'")
                        End If
                        nsCodeList.Add(code)
                    Next
                End If
            End If
            strSql = " SELECT BED.BD_CODE,BED.BDC_NO, "
            ' Counts unreleased allocations for the bed. A count of 1 keeps the stored BDC_OCCUP.
            ' A count of 0 turns 'O' into 'A' and keeps any other value. Any other count gives
            ' 'M'. For example, 0 allocations with BDC_OCCUP 'O' reports 'A'.
            strSql = strSql & " DECODE((select count(bd_code) from rmall where rmall.bd_code=bed.bd_code and rmall.RMD_RELESEDATE is null),1,BED.BDC_OCCUP,0,decode(BED.BDC_OCCUP,'O','A',BED.BDC_OCCUP),'M') BDC_OCCUP,  "
            strSql = strSql & "   BED.NS_CODE,NURSTATION.OU_CODE,"
            ' Either way a column named RTC_DESC exists, so callers read one name. nsDesc and
            ' roomTypeDesc below still carry both descriptions unchanged.
            If sType = "N" Then
                strSql = strSql & " NSC_DESC RTC_DESC ,"
            Else
                strSql = strSql & " RTC_DESC ,"
            End If
            ' BDN_OCCNO repeats the allocation count that drives the DECODE above, so callers can
            ' see why 'M' was chosen.
            strSql = strSql & " BED.RT_CODE ,(select count(bd_code) from rmall where rmall.bd_code=bed.bd_code and rmall.RMD_RELESEDATE is null) BDN_OCCNO,    "
            strSql = strSql & "      rgbcolor.rgn_value1, rgbcolor.rgn_value2, rgbcolor.rgn_value3,NSC_DESC,BED.BDC_VIPBED,NSC_DESC nsDesc, RTC_DESC roomTypeDesc   "
            ' Without holds an empty REQ_STATUS is still selected, so the result has the same
            ' columns whatever ShowHold is. This and the next two ShowHold branches must change
            ' together.
            If ShowHold = "Y" Then strSql = strSql & ",HK_CLEANING.REQ_STATUS " Else strSql = strSql & ",'' REQ_STATUS "
            strSql = strSql & "      FROM BED,NURSTATION,roomtype,rgbcolor   "
            If ShowHold = "Y" Then strSql = strSql & ",HK_CLEANING "
            strSql = strSql & " WHERE BED.NS_CODE=NURSTATION.NS_CODE  and BED.RT_CODE = roomtype.rt_code  and roomtype.rg_code = rgbcolor.rg_code(+)  AND BED.BDC_STATUS = 'Y'  "
            ' The (+) on both conditions outer-joins only hold rows with status 'H'. Beds without
            ' such a row stay in the result with a null REQ_STATUS instead of being dropped.
            If ShowHold = "Y" Then strSql = strSql & "  AND BED.BD_CODE=HK_CLEANING.BD_CODE(+) and HK_CLEANING.REQ_STATUS(+)='H' "
            strSql = strSql + " AND NVL(NSC_STATUS,'N') = 'Y' "
            ' Filter is inserted verbatim and must begin with a conjunction such as " AND ..." to
            ' form valid SQL. Any "?" inside it would shift the positional binding of the station
            ' codes added below.
            strSql = strSql & Filter

            If nsCodeList.Count > 0 Then
                ' One marker per code: two codes give "in (?,?)". An empty list adds no IN clause
                ' and so returns beds of every station.
                Dim placeholders(nsCodeList.Count - 1) As String
                For i As Integer = 0 To nsCodeList.Count - 1
                    placeholders(i) = "?"
                Next
                strSql = strSql & " and bed.NS_CODE in (" & String.Join(",", placeholders) & ")"
            End If
            cmdToExecute.CommandText = strSql
            ' OLE DB binds by position, not by name, so parameters are added in list order to
            ' match the markers one to one.
            For Each code As String In nsCodeList
                cmdToExecute.Parameters.AddWithValue("?", code)
            Next

            ' Load drains the reader, and Using closes it before Finally disposes the connection.
            Using dr As OleDbDataReader = cmdToExecute.ExecuteReader()
                dtBedStatus.Load(dr)
            End Using
            Return dtBedStatus
        Catch ex As System.Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                   & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                   , ex, "", "")
            ' Callers get Nothing rather than an empty table on failure and must check for it.
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnSysatro.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Combines three UNION ALL branches for one bed. The first is current admissions allocated
    ''' through unreleased rmall rows. The second is open, uncancelled room blockings, taking
    ''' patient details from PATIENT and outer-joining ipadmiss so a blocked patient without an
    ''' admission still appears. The third is admissions recorded directly on the bed with a non-'0'
    ''' IPC_STATUS, marked 'P'. Branches must keep the same column count and order, since UNION ALL
    ''' matches columns by position and names come from the first branch.
    ''' </summary>
    Function GetBeddetails(ByVal bno As String) As DataTable
        Dim obj As New AppSettings

        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim cnSysatro As OleDbConnection = New OleDbConnection

        Dim strSql As String = ""
        Dim dtBed As DataTable = New DataTable
        Try
            cnSysatro.ConnectionString = obj.GetConnectionString
            cnSysatro.Open()
            cmdToExecute.Connection = cnSysatro
            strSql &= "SELECT ipadmiss.ip_no, "
            strSql &= "  ipadmiss.ptc_sex, "
            ' Age text uses years if non-zero, else months if non-zero, else days. For example,
            ' yearage 0 and monthage 5 gives "5 Months".
            strSql &= "  DECODE(NVL(ipadmiss.ptn_Yearage,0),0,DECODE(NVL(ipadmiss.ptn_monthage,0),0, TO_CHAR(ipadmiss.PTN_DAYAGE) "
            strSql &= "  ||' Day',TO_CHAR(ipadmiss.ptn_monthage) "
            strSql &= "  ||' Months'),TO_CHAR(ipadmiss.ptn_Yearage) "
            strSql &= "  ||' Year') age, "
            strSql &= "  SCC_DESC, "
            strSql &= "  ''ipnumber, "
            ' Dots are removed from the salutation alias before ". " is added, so 'MR.' becomes
            ' "Mr. " followed by the name in initial capitals.
            strSql &= " initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || ipadmiss.PTC_PTNAME) PTC_PTNAME ,"
            strSql &= "  ipadmiss.PTC_LOADD1, "
            strSql &= "  ipadmiss.PTC_LOADD2, "
            ' A non-null phone equals its NVL value, so it becomes "Ph. " plus the number. A null
            ' phone gives 'N', which matches nothing, and the DECODE yields null.
            strSql &= "  DECODE(NVL(ipadmiss.PTC_LOPHONE,'N'),ipadmiss.PTC_LOPHONE, 'Ph. ' "
            strSql &= "  || ipadmiss.PTC_LOPHONE) PTC_LOPHONE, "
            strSql &= "  ipadmiss.PTC_LOADD3, "
            strSql &= "  BDC_NO, "
            strSql &= "  bed.bd_code, "
            strSql &= "  ipadmiss.pt_no, "
            strSql &= "  ipadmiss.ipd_date, "
            strSql &= "  rmall.RMC_OCCUPBY Occuptype, "
            strSql &= "  NVL(ipadmiss.IPC_STATUS,'0') IPC_STATUS, "
            strSql &= "  ipadmiss.IPD_DISC, "
            strSql &= "  NVL(patient.ptc_pttype,'NO') pttype "
            strSql &= "FROM ipadmiss, "
            strSql &= "  SALUTATION, "
            strSql &= "  schememast, "
            strSql &= "  bed, "
            strSql &= "  rmall, "
            strSql &= "  patient "
            strSql &= "WHERE ipadmiss.sc_CODE    = schememast.sc_CODE(+) "
            strSql &= "AND ipadmiss.SA_CODE      =SALUTATION.SA_CODE "
            strSql &= "AND dmc_slno             IS NULL "
            strSql &= "AND ipadmiss.IPC_STATUS  IS NULL "
            strSql &= "AND rmall.BD_CODE         =bed.bd_code "
            strSql &= "AND rmall.ip_no           =ipadmiss.ip_no "
            strSql &= "AND rmall.RMD_RELESEDATE IS NULL "
            strSql &= "AND bed.bd_code           =? "
            strSql &= "AND patient.pt_no         = ipadmiss.pt_no "
            strSql &= "UNION ALL "
            strSql &= "SELECT ipadmiss.ip_no, "
            strSql &= "  PATIENT.ptc_sex, "
            strSql &= "  DECODE(NVL(PATIENT.ptn_Yearage,0),0,DECODE(NVL(PATIENT.ptn_monthage,0),0, TO_CHAR(PATIENT.PTN_DAYAGE) "
            strSql &= "  ||' Day',TO_CHAR(PATIENT.ptn_monthage) "
            strSql &= "  ||' Months'),TO_CHAR(PATIENT.ptn_Yearage) "
            strSql &= "  ||' Year') age, "
            strSql &= "  SCC_DESC, "
            strSql &= "  ''ipnumber, "
            strSql &= " initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || PATIENT.PTC_PTNAME) PTC_PTNAME ,"
            strSql &= "  PATIENT.PTC_LOADD1 PTC_LOADD1, "
            strSql &= "  PATIENT.PTC_LOADD2 PTC_LOADD2, "
            strSql &= "  DECODE(NVL(PATIENT.PTC_LOPHONE,'N') ,PATIENT.PTC_LOPHONE, 'Ph. ' "
            strSql &= "  || PATIENT.PTC_LOPHONE) PTC_LOPHONE, "
            strSql &= "  PATIENT.PTC_LOADD3 PTC_LOADD3, "
            strSql &= "  BDC_NO, "
            strSql &= "  bed.bd_code, "
            strSql &= "  PATIENT.pt_no pt_no, "
            strSql &= "  ipd_date, "
            ' Blockings have no rmall row, so the occupancy type is empty here.
            strSql &= "  '' Occuptype, "
            strSql &= "  NVL(ipadmiss.IPC_STATUS,'0') IPC_STATUS, "
            strSql &= "  IPD_DISC, "
            strSql &= "  NVL(patient.ptc_pttype,'NO') pttype "
            strSql &= "FROM ipadmiss, "
            strSql &= "  SALUTATION, "
            strSql &= "  schememast, "
            strSql &= "  bed, "
            strSql &= "  ROOMBLOCKING, "
            strSql &= "  PATIENT "
            strSql &= "WHERE ROOMBLOCKING.PT_NO      = PATIENT.PT_NO "
            strSql &= "AND PATIENT.SA_CODE           = SALUTATION.SA_CODE "
            strSql &= "AND PATIENT.PT_NO             = ipadmiss.PT_NO(+) "
            strSql &= "AND ipadmiss.sc_CODE          = schememast.sc_CODE(+) "
            strSql &= "AND ROOMBLOCKING.BD_CODE      =bed.bd_code "
            strSql &= "AND ROOMBLOCKING.RBC_RELEASED = 'N' "
            strSql &= "AND NVL(ROOMBLOCKING.RBC_CANCEL,'N') = 'N' "
            strSql &= "AND bed.bd_code               =? "
            strSql &= "UNION ALL "
            strSql &= "SELECT ipadmiss.ip_no, "
            strSql &= "  ipadmiss.ptc_sex, "
            strSql &= "  DECODE(NVL(ipadmiss.ptn_Yearage,0),0,DECODE(NVL(ipadmiss.ptn_monthage,0),0, TO_CHAR(ipadmiss.PTN_DAYAGE) "
            strSql &= "  ||' Day',TO_CHAR(ipadmiss.ptn_monthage) "
            strSql &= "  ||' Months'),TO_CHAR(ipadmiss.ptn_Yearage) "
            strSql &= "  ||' Year') age, "
            strSql &= "  SCC_DESC, "
            strSql &= "  ''ipnumber, "
            strSql &= " initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || ipadmiss.PTC_PTNAME) PTC_PTNAME ,"
            strSql &= "  ipadmiss.PTC_LOADD1, "
            strSql &= "  ipadmiss.PTC_LOADD2, "
            strSql &= "  DECODE(NVL(ipadmiss.PTC_LOPHONE,'N'),ipadmiss.PTC_LOPHONE, 'Ph. ' "
            strSql &= "  || ipadmiss.PTC_LOPHONE) PTC_LOPHONE, "
            strSql &= "  ipadmiss.PTC_LOADD3, "
            strSql &= "  BDC_NO, "
            strSql &= "  bed.bd_code, "
            strSql &= "  ipadmiss.pt_no, "
            strSql &= "  ipadmiss.ipd_date, "
            ' Admissions found only through ipadmiss.BD_CODE are tagged 'P' in the Occuptype
            ' position. IPC_STATUS is left raw, and it is always non-'0' under this branch's
            ' filter.
            strSql &= "  'P', "
            strSql &= "  ipadmiss.IPC_STATUS, "
            strSql &= "  ipadmiss.IPD_DISC, "
            strSql &= "  NVL(patient.ptc_pttype,'NO') pttype "
            strSql &= "FROM ipadmiss, "
            strSql &= "  SALUTATION, "
            strSql &= "  schememast, "
            strSql &= "  bed, "
            strSql &= "  patient "
            strSql &= "WHERE ipadmiss.sc_CODE           = schememast.sc_CODE(+) "
            strSql &= "AND ipadmiss.SA_CODE      =SALUTATION.SA_CODE "
            strSql &= "AND dmc_slno                    IS NULL "
            strSql &= "AND NVL(ipadmiss.IPC_STATUS,'0')<>'0' "
            strSql &= "AND ipadmiss.BD_CODE             =bed.bd_code "
            strSql &= "AND bed.bd_code                  =? "
            strSql &= "AND patient.pt_no                = ipadmiss.pt_no "
            ' Sorts by the twelfth select-list column, currently bd_code. Adding or removing a
            ' column before it changes the sort key.
            strSql &= "ORDER BY 12"

            cmdToExecute.CommandText = strSql
            ' Three identical values fill the one "?" of each branch in branch order. If maps
            ' Nothing to an empty string so a parameter value is always supplied.
            cmdToExecute.Parameters.AddWithValue("?", If(bno, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(bno, ""))
            cmdToExecute.Parameters.AddWithValue("?", If(bno, ""))

            Using dr As OleDbDataReader = cmdToExecute.ExecuteReader()
                dtBed.Load(dr)
            End Using
            Return dtBed
        Catch ex As System.Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                    & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                    , ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnSysatro.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the active stations (NSC_STATUS 'Y') whose NSC_MHCODE equals mhcode, ordered by
    ''' description. A Nothing code is bound as an empty string.
    ''' </summary>
    Function GetFullNurseStations(ByVal mhcode As String) As DataTable
        Dim obj As New AppSettings

        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim cnSysatro As OleDbConnection = New OleDbConnection

        Dim strSql As String = ""
        Dim dtNurse As DataTable = New DataTable
        Try
            cnSysatro.ConnectionString = obj.GetConnectionString
            cnSysatro.Open()
            cmdToExecute.Connection = cnSysatro
            strSql = " SELECT nurstation.NS_CODE, nurstation.NSC_DESC, nurstation.NSC_ALIAS "
            strSql &= "  FROM nurstation "
            strSql &= " WHERE nurstation.NSC_STATUS = 'Y' AND NSC_MHCODE = ? order by nurstation.NSC_DESC"
            cmdToExecute.CommandText = strSql
            cmdToExecute.Parameters.AddWithValue("?", If(mhcode, ""))

            Using dr As OleDbDataReader = cmdToExecute.ExecuteReader()
                dtNurse.Load(dr)
            End Using
            Return dtNurse
        Catch ex As System.Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                    & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                    , ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            cnSysatro.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the sex on the bed's admission with the latest ipd_date among those with an unset
    ''' dmc_slno and a non-'0' IPC_STATUS, the same rows as the third branch of GetBeddetails.
    ''' </summary>
    Function Getbedgender(ByVal bdcode As String) As String
        Dim obj As New AppSettings
        Dim val As String = ""
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim cnSysatro As OleDbConnection = New OleDbConnection

        Dim strSql As String = ""
        Dim dtOutside As DataTable = New DataTable
        Try
            cnSysatro.ConnectionString = obj.GetConnectionString
            cnSysatro.Open()
            cmdToExecute.Connection = cnSysatro
            strSql = " SELECT  "
            strSql = strSql & "       ptc_sex "
            strSql = strSql & "  FROM ipadmiss,  bed "
            strSql = strSql & " WHERE   "
            strSql = strSql & "        dmc_slno IS NULL "
            strSql = strSql & "       AND NVL (ipadmiss.IPC_STATUS, '0') <> '0' "
            strSql = strSql & "       AND ipadmiss.BD_CODE = bed.bd_code "
            strSql = strSql & "       AND bed.bd_code = ?  "
            strSql = strSql & "ORDER By ipd_date desc "
            cmdToExecute.CommandText = strSql
            cmdToExecute.Parameters.AddWithValue("?", If(bdcode, ""))

            ' ExecuteScalar reads only the first column of the first row, so the descending date
            ' order is what makes this the latest admission.
            val = CStr(cmdToExecute.ExecuteScalar())
            Return val
        Catch ex As System.Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                     & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                     , ex, "", "")
            ' val is still "" if the failure happened before the scalar was read, so callers get
            ' an empty string rather than Nothing.
            Return val
        Finally
            cmdToExecute.Dispose()
            cnSysatro.Dispose()
        End Try
    End Function

End Class
