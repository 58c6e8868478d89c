' Looks up lab outlets and records sample collection for billed tests, using OleDb commands with
' positional "?" parameters. GetLabOutelts joins MULTIHOSPITAL to OUTLET on the lab outlet and
' filters by a search word. GenerateSampleNumber works on one connection in two transactions. The
' first gets a sample serial per distinct SubPdCode and writes SAMPLECOLLECTION, TESTRESULT and
' BILLDETL rows; the second resets the BILLDETL collected flag for tests still without a sample
' number. Every statement refills the reused command through AddQueryParameters, so values must
' follow placeholder order, and failures are logged rather than thrown.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext

Partial Public Class SampleCollectionDAL

    ''' <summary>
    ''' Returns outlets whose upper-cased "MH_CODE-description" or whose OU_CODE contains sWord,
    ''' ordered by description; an empty sWord gives the pattern "%%", which matches any non-null
    ''' value.
    ''' </summary>
    Public Function GetLabOutelts(Optional ByVal sWord As String = "", Optional ByVal MhCode As String = "") As Data.DataTable
        Dim connection As New OleDbConnection
        Dim command As New OleDbCommand
        Dim sqlQry As String = ""
        Dim dt As New Data.DataTable
        Dim dt1 As New Data.DataTable
        Dim AppSettings As New AppSettings
        Try
            connection.ConnectionString = AppSettings.GetConnectionString()
            connection.Open()
            command.Connection = connection
            sqlQry = " SELECT OUC_DESC, OU_CODE, INITCAP (OUC_DESC) OUTLETNAME ,MULTIHOSPITAL.MH_CODE||'-'||initcap(OUC_DESC) HoOuCode "
            sqlQry += "    FROM MULTIHOSPITAL, OUTLET"
            sqlQry += "   WHERE MULTIHOSPITAL.LABOUTLET = OUTLET.OU_CODE "
            ' OleDb binds by position, so the two placeholders take the two identical patterns
            ' added below, in that order.
            sqlQry += "   AND (upper(MULTIHOSPITAL.MH_CODE ||'-' ||OUC_DESC) LIKE ? OR OU_CODE LIKE ?) "
            sqlQry += "ORDER BY 1 NULLS FIRST "
            command.CommandText = sqlQry
            command.Parameters.AddWithValue("?", "%" + sWord.ToUpper() + "%")
            command.Parameters.AddWithValue("?", "%" + sWord.ToUpper() + "%")
            Using dr As OleDbDataReader = command.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must treat Nothing as failure, since the exception details go only to the
            ' log file.
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and connection are disposed on
            ' success and on failure.
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True only after both transactions commit. Bill serial, outlets and Marked are read
    ''' from the first distinct value in the list, so an empty list throws there and the method
    ''' returns False.
    ''' </summary>
    Public Function GenerateSampleNumber(ByVal SamplcollectionArray As List(Of SampleCollectionDto)) As Boolean
        Dim connection As New OleDbConnection
        Dim command As New OleDbCommand
        Dim AppSettings As New AppSettings
        Dim RowsAffected As Int32
        Dim sqlQry As String = ""
        connection.ConnectionString = AppSettings.GetConnectionString()
        connection.Open()
        command.Connection = connection
        ' One transaction covers every insert and update of the first phase, so a failure on any
        ' item rolls back all of them.
        Dim Transaction As OleDbTransaction = connection.BeginTransaction()
        command.Transaction = Transaction
        ' Captured once so every TESTRESULT row updated in this call gets the same collection
        ' time.
        Dim TimeValue As DateTime = DateTime.Now

        Dim settingDal As New SettingsDAL()

        Try

            ' Only the first distinct value is used: if the list held bills A and B, the later
            ' flag reset would check bill A only.
            Dim GrpBillSlNo As String = SamplcollectionArray.Select(Function(x) x.BillSlno).Distinct()(0).ToString()
            Dim OriginaloutLet As String = SamplcollectionArray.Select(Function(x) x.OriginalOutLet).Distinct()(0).ToString()
            Dim DestinationOutlet As String = SamplcollectionArray.Select(Function(x) x.DestinationOutlet).Distinct()(0).ToString()
            Dim Marked As String = SamplcollectionArray.Select(Function(x) x.Marked).Distinct()(0).ToString()
            Dim SampleDate As Date
            Dim tempDate As DateTime = System.DateTime.Now
            Dim tempYear As Integer = tempDate.Year
            sqlQry = " SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "
            command.CommandText = sqlQry
            ' HOSPITAL is read without a filter; ExecuteScalar returns the first column of the
            ' first row.
            Dim CentralHospital = command.ExecuteScalar()

            sqlQry = "SELECT SAMPLENO_GENERATION FROM BILLCOUNTER WHERE OU_CODE=?"
            command.CommandText = sqlQry
            AddQueryParameters(command, DestinationOutlet)
            ' The start number comes from the destination outlet's BILLCOUNTER row and is passed
            ' unchanged to every serial call below.
            Dim Startno = command.ExecuteScalar()

            ' One serial is generated per distinct sub code: items with codes X, X, Y give two
            ' serials, and both X items share the first.
            Dim Itm As IEnumerable(Of String) = (From x In SamplcollectionArray Select x.SubPdCode).Distinct()
            sqlQry = ""
            Dim sMWCountList As New List(Of SampleCollectionDto)
            For Each SubPdCode As String In Itm
                sMWCountList = (From smplitms In SamplcollectionArray Where smplitms.SubPdCode = SubPdCode Select smplitms).ToList()
                sqlQry = "SELECT  GEN_SMCSLNO_NEW(?,?,?,?,?) FROM DUAL"
                command.CommandText = sqlQry
                AddQueryParameters(command, SubPdCode.Trim(), Startno, tempYear, Marked, CentralHospital)
                Dim NewSampleSlno = command.ExecuteScalar()

                sqlQry = ""
                ' Runs after the number is read because it takes that number as input, along with
                ' the same arguments passed to GEN_SMCSLNO_NEW.
                sqlQry = "BEGIN PROC_GEN_SMCSLNO_UPDATE(?,?,?,?,?,?);END;"
                command.CommandText = sqlQry
                AddQueryParameters(command, SubPdCode.Trim(), Startno, tempYear, NewSampleSlno, Marked, CentralHospital)
                RowsAffected = command.ExecuteNonQuery()

                sqlQry = ""
                For Each objSC As SampleCollectionDto In sMWCountList
                    With objSC
                        sqlQry = ""
                        sqlQry = "INSERT INTO SAMPLECOLLECTION "
                        sqlQry += " (SMC_SLNO, SMC_TSCPDCODE, SMC_MARKED, BMC_SLNO, US_CODE, PD_CODE, BMC_CNT,SMC_MHCODE,SMC_LABOUTLET,SMC_MODULE,SMC_MACHINE,SMC_OSUSER ) "
                        sqlQry += " VALUES ( "
                        sqlQry += " ?,?,?, "
                        sqlQry += " ?,?,?,?,?,?,"
                        sqlQry += " ?,?,? ) "
                        command.CommandText = sqlQry
                        ' Every item in the group is stamped with the same NewSampleSlno.
                        AddQueryParameters(command, NewSampleSlno, .SubPdCode, .Marked, .BillSlno, .UserCode, .MainPdCode, .BillCnt, .MultiHospitalCode, .DestinationOutlet, .AppName, .MachineName, .UserDomainName)
                        RowsAffected = command.ExecuteNonQuery()

                        ' Follow-up updates run only when the insert reports exactly one row.
                        If RowsAffected = 1 Then
                            sqlQry = "SELECT NVL(TSN_SMPCANCOUNT,0) TSN_SMPCANCOUNT FROM TESTRESULT WHERE BMC_SLNO=? AND PD_CODE=? AND TSC_PDCODESUB=? AND BMC_CNT=?"
                            command.CommandText = sqlQry
                            AddQueryParameters(command, .BillSlno, .MainPdCode, .SubPdCode, .BillCnt)
                            ' NVL turns a null count into 0, so a missing value does not trigger
                            ' the procedure.
                            Dim SampleCount As Integer = command.ExecuteScalar()
                            If SampleCount >= 1 Then
                                Dim res As Integer
                                ' PROC_NORMVALUEUPD is run before the TESTRESULT update below, and
                                ' only when the count is at least 1.
                                sqlQry = " BEGIN PROC_NORMVALUEUPD(?,?,?,?);END;"
                                command.CommandText = sqlQry
                                AddQueryParameters(command, .BillSlno, .MainPdCode, .SubPdCode, .BillCnt)
                                res = command.ExecuteNonQuery()
                            End If

                            sqlQry = ""
                            sqlQry = "UPDATE TESTRESULT SET  "
                            sqlQry += " SMC_SLNO =?,BMD_COLL=to_date(?,'dd/MM/yyyy hh24:mi:ss'),  "
                            sqlQry += " TSC_TESTOUTSIDE =?,LABOUTLET=?,TSC_TESTOUTSIDEREMARKS=?,TSC_MHCODE=?"

                            sqlQry += " ,TSC_FRLABOUTLET =?,TSC_FRMHCODE=?"
                            ' TSC_SMPDELIVERED is set to null when the destination equals the
                            ' session's LbCode and to 'N' otherwise; this needs a live HttpContext
                            ' session.
                            If (.DestinationOutlet.Trim() = Current.Session("LbCode")) Then
                                sqlQry += " ,TSC_SMPDELIVERED = null "
                            Else
                                sqlQry += " ,TSC_SMPDELIVERED='N' "
                            End If
                            sqlQry += " WHERE  "
                            sqlQry += " BMC_SLNO=? AND BMC_CNT=?  "
                            sqlQry += " AND PD_CODE=? AND TSC_PDCODESUB=? "
                            command.CommandText = sqlQry
                            ' The time is formatted with the invariant culture to fit the to_date
                            ' mask, and apostrophes are stripped from the remarks; the twelve
                            ' values follow placeholder order.
                            AddQueryParameters(command, NewSampleSlno, TimeValue.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture), .OutsideTest, .DestinationOutlet.Trim(), .OutsideTestRemarks.Trim().Replace("'", ""), .MultiHospitalCode, Current.Session("LbCode"), .MultiHospitalCode.Trim(), .BillSlno, .BillCnt, .MainPdCode, .SubPdCode)
                            RowsAffected = command.ExecuteNonQuery()

                            sqlQry = ""
                            sqlQry = "UPDATE BILLDETL SET  "
                            sqlQry += " BMC_SCOLL ='Y'  "
                            sqlQry += " WHERE  "
                            sqlQry += " BMC_SLNO=? AND BMC_CNT=?  "
                            ' Only bill lines whose PKC_STATUS is 'Y' or null are marked
                            ' collected.
                            sqlQry += " AND PD_CODE=? AND NVL ( PKC_STATUS , 'Y' ) ='Y' "

                            command.CommandText = sqlQry
                            AddQueryParameters(command, .BillSlno, .BillCnt, .MainPdCode)
                            RowsAffected = command.ExecuteNonQuery()
                        End If
                    End With
                Next
            Next

            ' After this commit, a failure rolls back only the second transaction, so the method
            ' can return False with the first phase already saved.
            Transaction.Commit()
            Transaction = connection.BeginTransaction()
            command.Transaction = Transaction
            Dim dt As New Data.DataTable
            ' Finds tests of the grouped bill at the original outlet that were left without a
            ' sample number.
            sqlQry = " SELECT PD_CODE,BMC_CNT FROM TESTRESULT WHERE SMC_SLNO IS NULL AND BMC_SLNO=? AND LABOUTLET=?"
            command.CommandText = sqlQry
            AddQueryParameters(command, GrpBillSlNo, OriginaloutLet)

            'get the bill numbers for which no sample collection was availed, so that the BMC_SCOLL flag can be corrected
            Using dr As OleDbDataReader = command.ExecuteReader()
                dt.Load(dr)
            End Using
            'update the billdetl rows that were marked wrongly
            For Each dr As Data.DataRow In dt.Rows
                sqlQry = ""
                sqlQry = "UPDATE BILLDETL SET  "
                sqlQry += " BMC_SCOLL ='N'  "
                sqlQry += " WHERE  "
                sqlQry += " PD_CODE=? AND BMC_CNT=? AND BMC_SLNO=? "
                command.CommandText = sqlQry
                ' Values are ordered PD_CODE, BMC_CNT, BMC_SLNO to match this statement's
                ' placeholders, not the SELECT's columns.
                AddQueryParameters(command, dr.Item("PD_CODE"), dr.Item("BMC_CNT"), GrpBillSlNo)
                RowsAffected = command.ExecuteNonQuery()
            Next

            Transaction.Commit()
            connection.Close()

            Return True
        Catch ex As Exception
            ' Rolls back whichever transaction is currently assigned, first or second phase.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            AppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Clears the parameter list first because each method reuses one command for many statements.
    ''' Nothing is sent as DBNull.Value so that a missing value reaches the database as null.
    ''' </summary>
    Private Shared Sub AddQueryParameters(ByVal command As OleDbCommand, ByVal ParamArray values() As Object)
        command.Parameters.Clear()
        For Each value As Object In values
            command.Parameters.AddWithValue("?", If(value, DBNull.Value))
        Next
    End Sub

End Class
