' Data-access routines for sample collection that read today's latest bill token, a hospital's
' holidays and a bill counter's back/forward values, and that assign sample numbers to a batch of
' collected tests. Each method opens its own OleDb connection from AppSettings, runs positional
' "?" queries, and disposes the command and connection in Finally. GenerateMutliSampleNumber does
' all of its work on one connection and one transaction. It asks the database for a sample number,
' inserts SAMPLECOLLECTION rows, and updates TESTRESULT and BILLDETL, then commits all of it or
' rolls all of it back. ToDbValue converts every parameter value before it is bound.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class SampleCollectionDAL
    ''' <summary>
    ''' Returns the highest BMN_TOKEN and latest BMD_DATE among today's bills that are not
    ''' cancelled. Because the query uses aggregates with no GROUP BY, it yields one row even when
    ''' no bill matches, with both columns null in that case. On any error it logs and returns
    ''' Nothing instead of throwing.
    ''' </summary>
    Public Function GetTokenNumber() As DataTable
        Dim _appSetting As New AppSettings
        Dim dt As DataTable
        Dim objClass As ClassDbFunctions

        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim StrSql As String = ""
        dt = New DataTable
        objClass = New ClassDbFunctions
        Try
            With objConn
                .ConnectionString = _appSetting.GetConnectionString
                .Open()
            End With
            With objCmd
                .Connection = objConn
                ' Nvl treats a null cancel flag as 'N', so bills with no cancel flag count as
                ' active.
                StrSql = StrSql & " Select max(bmn_token) lasttoken ,max(bmd_date)billdate "
                StrSql = StrSql & " From  billmast Where Bmn_Token Is Not Null "
                StrSql = StrSql & " And Nvl(Bmc_Cancel,'N')='N' "
                ' The day's bounds come from the web server's clock, not the database's.
                ' InvariantCulture keeps the text as dd/MM/yyyy so it matches the to_date mask
                ' whatever the thread culture is, and the range runs from 00:00:00 to 23:59:59 of
                ' that day.
                StrSql = StrSql & " And BMD_DATE between  to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  "
                StrSql = StrSql & " and to_date('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                .CommandText = StrSql
                Using rs As OleDbDataReader = .ExecuteReader
                    dt.Load(rs)
                End Using
                Return dt

            End With
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the holiday rows for one hospital code. The date comes back as text in dd/MM/YYYY form
    ''' rather than as a date value, so callers must parse it. On failure it returns Nothing.
    ''' </summary>
    Public Function GetHospitalHolidays(Optional ByVal MhCode As String = "") As DataTable
        Dim _appSetting As New AppSettings
        Dim dt, dtReturn As DataTable
        Dim objCmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Dim StrSql As String = ""
        dt = New DataTable
        dtReturn = New DataTable
        Try
            With objConn
                .ConnectionString = _appSetting.GetConnectionString
                .Open()
            End With
            With objCmd
                .Connection = objConn
                StrSql = StrSql & "SELECT TO_CHAR(hod_date,'dd/MM/YYYY')hod_date, "
                StrSql = StrSql & "  hoc_desc, "
                StrSql = StrSql & "  us_code "
                StrSql = StrSql & "  FROM hospholiday "
                StrSql = StrSql & "   WHERE HOC_mhcode=?"
                .CommandText = StrSql
                ' ToDbValue binds a missing code as DBNull, so the filter then matches no row.
                .Parameters.AddWithValue("?", ToDbValue(MhCode))
                Using rs As OleDbDataReader = .ExecuteReader
                    dt.Load(rs)
                End Using
                Return dt
            End With
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the LBN_BACK and LBN_FORW columns of the bill counter linked to a hospital's lab
    ''' outlet, renamed to IPN_BACKWARD and IPN_FORWARD. Unlike the other readers, it logs and then
    ''' rethrows the error wrapped in a new exception rather than returning Nothing.
    ''' </summary>
    Public Function IpPrinterHead(Optional ByVal hocode As String = "") As DataTable
        Dim _appSetting As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim dt, dtReturn As DataTable
        Dim sql As String = ""
        dt = New DataTable
        Try
            With objConn
                .ConnectionString = _appSetting.GetConnectionString
                .Open()
            End With
            With objCmd
                .Connection = objConn
                sql = sql & " SELECT LBN_BACK IPN_BACKWARD, "
                sql = sql & "  LBN_FORW IPN_FORWARD "
                sql = sql & "  FROM BILLCOUNTER, "
                sql = sql & "  MULTIHOSPITAL "
                ' The join links MULTIHOSPITAL.LABOUTLET to BILLCOUNTER.OU_CODE, so the result
                ' holds one row for each counter of that outlet.
                sql = sql & "  WHERE BILLCOUNTER.OU_CODE=MULTIHOSPITAL.LABOUTLET "
                sql = sql & "   AND MULTIHOSPITAL.MH_CODE=?"
                ' Adding the parameter before setting CommandText is harmless, because OleDb binds
                ' "?" markers by position when the command runs.
                .Parameters.AddWithValue("?", hocode.Trim)
                .CommandText = sql
                Using rs As OleDbDataReader = .ExecuteReader
                    dt.Load(rs)
                End Using
                objConn.Close()
                dtReturn = dt
            End With
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try
        Return dtReturn
    End Function

    ''' <summary>
    ''' Assigns sample numbers to every test in the list and records the collection. The list is
    ''' grouped by SampleType, and within each type by PdCode, and each (type, PdCode) pair gets one
    ''' new number. For example, items A/P1, A/P1, A/P2 and B/P1 produce three numbers, and the
    ''' first is shared by two inserted rows. It returns True after a commit. It returns False after
    ''' a rollback if anything inside the Try fails, which includes an empty list, because ToString
    ''' on the missing first element throws.
    ''' </summary>
    Public Function GenerateMutliSampleNumber(ByVal SamplcollectionArray As List(Of SampleCollectionDto)) As Boolean
        Dim objConn As New OleDbConnection
        Dim objCmd As New OleDbCommand
        Dim tran As OleDbTransaction
        Dim rtn As Integer
        Dim rtnFlg As Integer
        Dim StrSql As String = ""
        Dim _appSetings As New AppSettings
        Dim objCurrDate As DateTime = DateTime.Now
        Dim objSettingsDal As New SettingsDAL()
        objConn.ConnectionString = _appSetings.GetConnectionString
        ' The connection opens and the transaction begins before the Try, so a failure here
        ' reaches the caller as an exception, not as False.
        objConn.Open()
        objCmd.Connection = objConn
        tran = objConn.BeginTransaction
        ' The one command object carries the transaction for every statement below, so all of them
        ' commit or roll back together.
        objCmd.Transaction = tran
        Try
            ' Only the first distinct value is used here and for the bill outlet and bill number
            ' below. All items are therefore expected to share these values.
            Dim firstTestCode As String = SamplcollectionArray.Select(Function(Z) Z.OutSideTestDestinationOutlet).Distinct().ElementAtOrDefault(0).ToString

            Dim BilLabOutLet As String = SamplcollectionArray.Select(Function(Z) Z.billLabOutLet).Distinct().ElementAtOrDefault(0).ToString
            Dim SampleNumber As String = ""
            Dim SampleStartNumber As Object
            Dim SampleFormat As Object
            Dim CurrentYear As Integer = DateTime.Now.Year
            Dim SampleCollectionNumber As Object
            Dim SampleCollectionNumberNew As Object
            StrSql = " SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "
            objCmd.CommandText = StrSql
            ' ExecuteScalar takes the first column of the first HOSPITAL row. That value is passed
            ' as the last argument both to the generator function and to the update procedure.
            SampleStartNumber = objCmd.ExecuteScalar
            StrSql = "SELECT SAMPLENO_GENERATION FROM BILLCOUNTER WHERE OU_CODE=?"
            objCmd.CommandText = StrSql
            objCmd.Parameters.Clear()
            objCmd.Parameters.AddWithValue("?", ToDbValue(BilLabOutLet))
            ' The counter's SAMPLENO_GENERATION setting for the bill's lab outlet is passed to
            ' both number routines as their second argument.
            SampleFormat = objCmd.ExecuteScalar
            Dim _newArray = SamplcollectionArray.Select(Function(Z) Z.SampleType).Distinct()
            For Each SampleTypeEach In _newArray

                Dim getTestCode = SamplcollectionArray.Where(Function(Z) Object.Equals(Z.SampleType, SampleTypeEach)).Select(Function(Z) Z.PdCode).Distinct()
                StrSql = ""
                ' This is the same for every sample type. It is only used by the reset query at
                ' the end of each pass through the outer loop.
                Dim _billSlno As String = SamplcollectionArray.Select(Function(Z) Z.BillSlno).Distinct().ElementAtOrDefault(0).ToString
                Dim ListLabSlno As New List(Of SampleCollectionDto)()
                For Each _testCode In getTestCode
                    ListLabSlno = SamplcollectionArray.Where(Function(z) z.PdCode = _testCode AndAlso Object.Equals(z.SampleType, SampleTypeEach)).Select(Function(Z) Z).ToList()
                    ' CurrentYear is concatenated into the SQL text as a literal, while the other
                    ' four arguments are bound in order. That order must match the function's own
                    ' parameter order.
                    StrSql = "SELECT " & " GEN_SMCSLNO_NEW(?,?," & CurrentYear & ",?,?) FROM DUAL"
                    objCmd.CommandText = StrSql
                    objCmd.Parameters.Clear()
                    objCmd.Parameters.AddWithValue("?", ToDbValue(_testCode.Trim()))
                    objCmd.Parameters.AddWithValue("?", ToDbValue(SampleFormat))
                    objCmd.Parameters.AddWithValue("?", ToDbValue(firstTestCode))
                    objCmd.Parameters.AddWithValue("?", ToDbValue(SampleStartNumber))
                    SampleCollectionNumberNew = objCmd.ExecuteScalar
                    StrSql = ""
                    ' The number just produced is passed back to the update procedure in the third
                    ' bound position, after the literal year. Both calls receive the same test
                    ' code, format, outlet and start value.
                    StrSql = "BEGIN PROC_GEN_SMCSLNO_UPDATE(?,?," & CurrentYear & ",?,?,?);END;"
                    objCmd.CommandText = StrSql
                    objCmd.Parameters.Clear()
                    objCmd.Parameters.AddWithValue("?", ToDbValue(_testCode.Trim()))
                    objCmd.Parameters.AddWithValue("?", ToDbValue(SampleFormat))
                    objCmd.Parameters.AddWithValue("?", ToDbValue(SampleCollectionNumberNew))
                    objCmd.Parameters.AddWithValue("?", ToDbValue(firstTestCode))
                    objCmd.Parameters.AddWithValue("?", ToDbValue(SampleStartNumber))
                    rtn = objCmd.ExecuteNonQuery

                    StrSql = ""
                    ' Every list item for the current type and test gets a SAMPLECOLLECTION row
                    ' carrying the shared number.
                    For Each scollection In ListLabSlno
                        Dim sampleDto As SampleCollectionDto = scollection
                        StrSql = ""
                        StrSql = "INSERT INTO SAMPLECOLLECTION "
                        ' The twelve columns match the twelve Parameters.AddWithValue calls below
                        ' one for one, in order. Adding, removing or reordering a column means
                        ' changing both lists together.
                        StrSql = StrSql & " (SMC_SLNO, SMC_TSCPDCODE, SMC_MARKED, BMC_SLNO, US_CODE, PD_CODE, BMC_CNT,SMC_MHCODE,SMC_LABOUTLET,SMC_MODULE,SMC_MACHINE,SMC_OSUSER ) "
                        StrSql = StrSql & " VALUES ( "
                        StrSql = StrSql & " ?,?,?, "
                        StrSql = StrSql & " ?,?,?,?,?,?,"
                        StrSql = StrSql & "?,?,? ) "
                        objCmd.CommandText = StrSql
                        objCmd.Parameters.Clear()
                        objCmd.Parameters.AddWithValue("?", ToDbValue(SampleCollectionNumberNew))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.SubPdCode))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.Marked))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.BillSlno))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.UserCode))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.MainPdCode))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.BillCnt))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.MultiHospitalCode))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.DestinationOutlet))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.AppName))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.MachineName))
                        objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.UserDomainName))
                        rtnFlg = objCmd.ExecuteNonQuery
                        ' The follow-up updates run only when the insert reports exactly one
                        ' affected row. A different count skips them silently, with no error.
                        If rtnFlg = 1 Then
                            'update normal value
                            Dim pdCodeCheck As Integer
                            StrSql = "SELECT NVL(TSN_SMPCANCOUNT,0) TSN_SMPCANCOUNT FROM TESTRESULT WHERE BMC_SLNO=? AND PD_CODE=? AND TSC_PDCODESUB=? AND BMC_CNT=?"
                            objCmd.CommandText = StrSql
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.BillSlno))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.MainPdCode))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.SubPdCode))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.BillCnt))
                            ' When no TESTRESULT row matches, ExecuteScalar returns Nothing and
                            ' CInt turns that into 0, so the normal-value procedure is skipped.
                            pdCodeCheck = CInt(objCmd.ExecuteScalar)
                            ' The procedure runs only when the row's TSN_SMPCANCOUNT is 1 or more.
                            If pdCodeCheck >= 1 Then
                                StrSql = " BEGIN PROC_NORMVALUEUPD(?,?,?,?);END;"
                                objCmd.CommandText = StrSql
                                objCmd.Parameters.Clear()
                                objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.BillSlno))
                                objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.MainPdCode))
                                objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.SubPdCode))
                                objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.BillCnt))
                                Dim rtnNormalValue = objCmd.ExecuteNonQuery()
                            End If
                            StrSql = ""
                            StrSql = "UPDATE TESTRESULT SET  "
                            ' The collection time is the objCurrDate captured once at the start,
                            ' so every row updated in this call gets the same BMD_COLL. The time
                            ' is written as literal text, while the other values use markers.
                            StrSql = StrSql & " SMC_SLNO =?,BMD_COLL=to_date('" & objCurrDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),  "
                            StrSql = StrSql & " TSC_TESTOUTSIDE =?,LABOUTLET=?,TSC_TESTOUTSIDEREMARKS=?,TSC_MHCODE=?"
                            StrSql = StrSql & " ,TSC_FRLABOUTLET =?,TSC_FRMHCODE=?"
                            ' The seven SET values are bound before the delivered clause and the
                            ' WHERE markers are appended. That works only because the delivered
                            ' clause adds no "?", which keeps positional order intact. A marker
                            ' added there would shift every later binding.
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("?", ToDbValue(SampleCollectionNumberNew))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.OutsideTest))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.DestinationOutlet.Trim()))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.OutsideTestRemarks.Trim()))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.MultiHospitalCode))
                            ' TSC_FRLABOUTLET takes the lab code from the current web session, so
                            ' this method needs an active HttpContext with a session.
                            objCmd.Parameters.AddWithValue("?", ToDbValue(HttpContext.Current.Session("LbCode")))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.MultiHospitalCode.Trim))

                            'Condition for delivered or undelivered
                            'If testresult's outlet & billcounter's outlet is same path 1 the delivered is null. If not path 2 the delivered is no.
                            If sampleDto.DestinationOutlet.Trim = HttpContext.Current.Session("LbCode") Then
                                StrSql &= " ,TSC_SMPDELIVERED = null "
                            Else
                                StrSql &= " ,TSC_SMPDELIVERED='N' "
                            End If

                            StrSql = StrSql & " WHERE  "
                            StrSql = StrSql & " BMC_SLNO=? AND BMC_CNT=?  "
                            StrSql = StrSql & " AND PD_CODE=? AND TSC_PDCODESUB=? "
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.BillSlno))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.BillCnt))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.MainPdCode))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.SubPdCode))
                            objCmd.CommandText = StrSql
                            rtn = objCmd.ExecuteNonQuery
                            StrSql = ""

                            'update collected bill detail
                            StrSql = ""
                            ' The bill detail line for the main test is flagged as collected.
                            ' Lines whose PKC_STATUS is null count as 'Y' and are included.
                            StrSql = "UPDATE BILLDETL SET  "
                            StrSql = StrSql & " BMC_SCOLL ='Y'  "
                            StrSql = StrSql & " WHERE  "
                            StrSql = StrSql & " BMC_SLNO=? AND BMC_CNT=?  "
                            StrSql = StrSql & " AND PD_CODE=? AND NVL ( PKC_STATUS , 'Y' ) ='Y' "
                            objCmd.CommandText = StrSql
                            objCmd.Parameters.Clear()
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.BillSlno))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.BillCnt))
                            objCmd.Parameters.AddWithValue("?", ToDbValue(sampleDto.MainPdCode))
                            rtn = objCmd.ExecuteNonQuery
                        End If
                    Next
                Next
                Dim dtCollection As New DataTable
                ' After each sample type is processed, any TESTRESULT row of the bill at the
                ' bill's lab outlet that still has no sample number is found. Its bill detail line
                ' is set back to 'N', so a line marked 'Y' above is reset while any of its
                ' sub-tests remains uncollected.
                StrSql = " SELECT PD_CODE,BMC_CNT FROM TESTRESULT WHERE SMC_SLNO IS NULL AND BMC_SLNO=? AND LABOUTLET=?"
                objCmd.CommandText = StrSql
                objCmd.Parameters.Clear()
                ' The bill number is bound to BMC_SLNO here and in the reset below.
                objCmd.Parameters.AddWithValue("?", ToDbValue(_billSlno))
                objCmd.Parameters.AddWithValue("?", ToDbValue(BilLabOutLet))
                Using rs As OleDbDataReader = objCmd.ExecuteReader
                    dtCollection.Load(rs)
                End Using
                ' This reset runs once per sample type. A line can therefore move between 'Y' and
                ' 'N' across passes, and only the state after the final pass is committed.
                For Each row As DataRow In dtCollection.Rows
                    StrSql = ""
                    StrSql = "UPDATE BILLDETL SET  "
                    StrSql = StrSql & " BMC_SCOLL ='N'  "
                    StrSql = StrSql & " WHERE  "
                    StrSql = StrSql & " PD_CODE=? AND BMC_SLNO=? AND BMC_CNT=?"
                    objCmd.CommandText = StrSql
                    objCmd.Parameters.Clear()
                    ' PD_CODE and BMC_CNT come back from the reader as objects and are converted
                    ' to strings, which is also the form ToDbValue would produce.
                    objCmd.Parameters.AddWithValue("?", ToDbValue(row("PD_CODE").ToString()))
                    objCmd.Parameters.AddWithValue("?", ToDbValue(_billSlno))
                    objCmd.Parameters.AddWithValue("?", ToDbValue(row("BMC_CNT").ToString()))
                    rtn = objCmd.ExecuteNonQuery
                Next
            Next
            ' The commit happens only after every sample type has been handled. A single failure
            ' anywhere undoes all inserts, updates and procedure calls made on this transaction.
            tran.Commit()
            objConn.Close()
            Return True
        Catch ex As Exception
            ' The rollback comes before logging, so a failure inside the log call cannot leave the
            ' transaction open.
            tran.Rollback()
            _appSetings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCmd.Dispose()
            objConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Every bound value passes through here. Nothing and DBNull become DBNull.Value, and anything
    ''' else is converted with CStr, so all parameters reach the database as text. For example, an
    ''' Integer 5 is sent as "5".
    ''' </summary>
    Private Shared Function ToDbValue(ByVal value As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) Then
            Return DBNull.Value
        End If
        Return CStr(value)
    End Function

End Class
