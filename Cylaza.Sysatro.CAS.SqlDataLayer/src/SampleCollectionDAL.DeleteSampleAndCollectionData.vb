' Data access for cancelling lab samples and for reading the rows that the sample collection,
' acceptance and work-group screens work on, all against an Oracle database over OleDb. Each
' method opens its own connection from AppSettings and disposes the command and connection in
' Finally. On any exception it logs through SaveTextToFile and returns False or Nothing, so
' callers cannot tell an error from a real negative answer. Every statement uses positional "?"
' markers, so the order of the AddSampleParameter calls must match the order of the markers in the
' built text. DeleteSampleNumber is the only writer, and its cancel flag 'C' is what the two
' collection readers filter out.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Configuration
Imports System.Globalization
Imports System.IO


Partial Public Class SampleCollectionDAL
    ''' <summary>
    ''' Cancels each sample in the list inside one transaction: it marks the collection row, resets
    ''' the linked test results, reopens the bill line for collection, and writes an audit row plus
    ''' a collection log row. Returns True only after the commit, and an empty list commits nothing
    ''' and still returns True.
    ''' </summary>
    Public Function DeleteSampleNumber(ByVal SamplcollectionArray As List(Of Cylaza.Sysatro.CAS.Core.SampleCollectionDto)) As Boolean

        ' declaration of local variables

        Dim settings As New AppSettings

        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        ' Stays Nothing if the connection fails to open, which is why the rollback in Catch checks
        ' it first.
        Dim tran As OleDbTransaction
        Dim strQuery As String = ""
        Dim SamplecollectionData As SettingsDAL = New SettingsDAL
        Try
            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The command is bound to this one transaction, so every statement for every item in
            ' the loop commits or rolls back together.
            tran = cn.BeginTransaction()
            cmd.Transaction = tran

            For Each Samplecollection As Cylaza.Sysatro.CAS.Core.SampleCollectionDto In SamplcollectionArray
                With Samplecollection
                    ' The same command object is reused for every statement, so the parameters
                    ' must be cleared before each new text or stale values would shift into the
                    ' wrong markers.
                    cmd.Parameters.Clear()
                    strQuery = ""
                    strQuery = " UPDATE SAMPLECOLLECTION "
                    strQuery &= "   SET SMC_CANCEL = 'C', "
                    strQuery &= "    SMC_CANCELREASON = ?, "
                    ' The reason is trimmed and has its single quotes stripped before binding, so
                    ' the stored cancel reason can differ from the raw Remarks.
                    AddSampleParameter(cmd, .Remarks.Trim.Replace("'", ""))
                    strQuery &= "    SMC_CANCELLEDUSER = ?, "
                    AddSampleParameter(cmd, .UserCode)
                    strQuery &= "    SMD_CANCELDATE = SYSDATE "
                    strQuery &= " WHERE     SMC_SLNO = ? "
                    AddSampleParameter(cmd, .SampleNo)
                    strQuery &= "       AND SMC_TSCPDCODE = ? "
                    AddSampleParameter(cmd, .SubPdCode)
                    strQuery &= "       AND PD_CODE = ? "
                    AddSampleParameter(cmd, .MainPdCode)
                    strQuery &= "       AND BMC_CNT = ? "
                    AddSampleParameter(cmd, .BillCnt)
                    strQuery &= "       AND BMC_SLNO = ? "
                    AddSampleParameter(cmd, .BillSlno)
                    cmd.CommandText = strQuery
                    ' The update matches on sample number, sub code, main code and both bill keys,
                    ' so it should hit one row.
                    Dim Cnt As Integer = cmd.ExecuteNonQuery
                    ' Follow-on steps run only when exactly one collection row was cancelled; with
                    ' 0 or several matches the item is skipped silently, the loop goes on, and the
                    ' method still returns True.
                    If Cnt = 1 Then
                        Dim CountSampCancel As Integer = 0
                        cmd.Parameters.Clear()
                        ' Gives the next cancel counter for this bill line and sub code: with no
                        ' rows or only nulls NVL yields 0 and the result is 1; with a current
                        ' maximum of 2 the result is 3.
                        strQuery = "SELECT NVL(MAX(TSN_SMPCANCOUNT),0) + 1 CNT FROM TESTRESULT WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                        AddSampleParameter(cmd, .BillSlno)
                        AddSampleParameter(cmd, .BillCnt)
                        AddSampleParameter(cmd, .MainPdCode)
                        AddSampleParameter(cmd, .SubPdCode)
                        cmd.CommandText = strQuery
                        ' ExecuteScalar returns the number as an Object, and the assignment
                        ' converts it to Integer under late binding.
                        CountSampCancel = cmd.ExecuteScalar

                        cmd.Parameters.Clear()
                        strQuery = ""
                        strQuery = " UPDATE TESTRESULT "
                        ' The counter is a locally computed Integer, so it is concatenated into
                        ' the text instead of bound. The other columns clear the sample link, work
                        ' list, acceptance, delivery and barcode state so the test can be
                        ' collected again.
                        strQuery &= "   SET SMC_SLNO = NULL,TSC_WORKLISTNO=NULL,TSC_SMPACCEPTED='N',TSN_SMPCANCOUNT=" & CountSampCancel & ", "
                        strQuery &= "   TSD_SMPACCEPTEDDT =NULL,TSC_SMPDELIVERED=NULL,TSD_SMPDELIVEREDDT=NULL, "
                        strQuery &= "   TSD_BARCODEGEN = NULL "
                        ' BMD_COLL is cleared for every value of SampCollRequired except exactly
                        ' "N", and that includes Nothing, because VB string comparison treats
                        ' Nothing as empty.
                        If Not .SampCollRequired = "N" Then
                            strQuery &= ",BMD_COLL=NULL "
                        End If
                        strQuery &= " WHERE     BMC_SLNO = ? "
                        AddSampleParameter(cmd, .BillSlno)
                        strQuery &= "       AND BMC_CNT = ? "
                        AddSampleParameter(cmd, .BillCnt)
                        strQuery &= "       AND PD_CODE = ? "
                        AddSampleParameter(cmd, .MainPdCode)
                        strQuery &= "       AND TSC_PDCODESUB = ? "
                        AddSampleParameter(cmd, .SubPdCode)
                        cmd.CommandText = strQuery
                        Cnt = cmd.ExecuteNonQuery

                        cmd.Parameters.Clear()
                        strQuery = ""
                        ' Sets the bill line back to not collected; this update has no sub-code
                        ' filter, so it applies to the whole main-code line for this bill and
                        ' count.
                        strQuery = " UPDATE BILLDETL "
                        strQuery &= "   SET BMC_SCOLL = 'N' "
                        strQuery &= " WHERE BMC_SLNO = ? AND PD_CODE = ? AND BMC_CNT = ? "
                        AddSampleParameter(cmd, .BillSlno)
                        AddSampleParameter(cmd, .MainPdCode)
                        AddSampleParameter(cmd, .BillCnt)
                        cmd.CommandText = strQuery
                        Cnt = cmd.ExecuteNonQuery

                        cmd.Parameters.Clear()
                        ' Writes the audit record of the cancellation: the module, type, action
                        ' and after-text are fixed literals, and the remaining values are bound in
                        ' the same order as the column list.
                        strQuery = " INSERT INTO APPLOG (APC_MODULE, "
                        strQuery &= "                    APD_DATE, "
                        strQuery &= "                    APC_DOCNO, "
                        strQuery &= "                    APD_DOCDATE, "
                        strQuery &= "                    APC_TYPE, "
                        strQuery &= "                    APC_BEFORE, "
                        strQuery &= "                    APC_ACTION, "
                        strQuery &= "                    APC_AFTER, "
                        strQuery &= "                    PT_NO, "
                        strQuery &= "                    US_CODE, "
                        strQuery &= "                    APC_REASON, "
                        strQuery &= "                    CREATED_US_CODE, "
                        strQuery &= "                    APC_MHCODE, "
                        strQuery &= "                    apc_machine, "
                        strQuery &= "                    apc_osuser, "
                        strQuery &= "                    apc_modulefrom) "
                        strQuery &= "     VALUES ('LR', "
                        strQuery &= "             SYSDATE, "
                        strQuery &= "             ?, "
                        AddSampleParameter(cmd, .BillNo)
                        ' The sample date is written in 12-hour form with InvariantCulture so the
                        ' AM/PM designator always reads "AM" or "PM", matching the Oracle mask;
                        ' for example, a time of 14:07:09 becomes "02:07:09 PM".
                        strQuery &= "             TO_DATE('" & .Sampledate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM') , "
                        strQuery &= "             'SAMPLE CANCELLATION', "
                        strQuery &= "             ?, "
                        ' The before-text is built from the sample number and name, for example
                        ' "Cancelled Sample No.(S1) of Serum" when SampleNo is S1 and SampleName
                        ' is Serum.
                        AddSampleParameter(cmd, "Cancelled Sample No.(" & .SampleNo & ") of " & .SampleName)
                        strQuery &= "             'C', "
                        strQuery &= "             'Sample Cancelled', "
                        strQuery &= "             ?, "
                        AddSampleParameter(cmd, .PatientID)
                        strQuery &= "             ?, "
                        AddSampleParameter(cmd, .UserCode)
                        strQuery &= "             ?, "
                        AddSampleParameter(cmd, .Remarks.Trim.Replace("'", ""))
                        strQuery &= "             ?, "
                        ' UserCode is bound twice, once for US_CODE and once for CREATED_US_CODE,
                        ' because each marker takes its own positional value.
                        AddSampleParameter(cmd, .UserCode)
                        strQuery &= "             ?, "
                        AddSampleParameter(cmd, .MultiHospitalCode)
                        strQuery &= "             ?, "
                        AddSampleParameter(cmd, .MachineName)
                        strQuery &= "             ?, "
                        AddSampleParameter(cmd, .UserName)
                        strQuery &= "             ? )  "
                        AddSampleParameter(cmd, .AppName)
                        cmd.CommandText = strQuery
                        Cnt = cmd.ExecuteNonQuery
                        cmd.Parameters.Clear()
                        strQuery = ""
                        ' Checks whether a collection log row already exists for this sample, sub
                        ' code and bill, so that cancelling the same sample again does not add a
                        ' duplicate log entry.
                        strQuery = "SELECT COUNT(*) FROM SAMPLECOLLECTIONLOG WHERE SMC_SLNO=? AND SMC_TSCPDCODE=? AND BMC_SLNO=?"
                        AddSampleParameter(cmd, .SampleNo)
                        AddSampleParameter(cmd, .SubPdCode)
                        AddSampleParameter(cmd, .BillSlno)
                        cmd.CommandText = strQuery
                        Dim CntSMCSLNO = cmd.ExecuteScalar
                        ' CntSMCSLNO is an Object from ExecuteScalar, and the comparison with 0
                        ' relies on late-bound numeric conversion.
                        If CntSMCSLNO = 0 Then
                            cmd.Parameters.Clear()
                            strQuery = ""
                            strQuery = " INSERT INTO SAMPLECOLLECTIONLOG (SMC_SLNO, "
                            strQuery &= "                                   SMC_TSCPDCODE, "
                            strQuery &= "                                   BMC_SLNO, "
                            strQuery &= "                                   US_CODE, "
                            strQuery &= "                                  SMC_DATE, "
                            strQuery &= "                                   SMC_DELREASON, "
                            strQuery &= "                                   PD_CODE, "
                            strQuery &= "                                  BMC_CNT, "
                            strQuery &= "                                   SMC_MHCODE) "
                            strQuery &= "     VALUES (?, "
                            AddSampleParameter(cmd, .SampleNo)
                            strQuery &= "             ?, "
                            AddSampleParameter(cmd, .SubPdCode)
                            strQuery &= "             ?, "
                            AddSampleParameter(cmd, .BillSlno)
                            strQuery &= "             ?, "
                            AddSampleParameter(cmd, .UserCode)
                            strQuery &= "             TO_DATE('" & .Sampledate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'), "
                            strQuery &= "             ?, "
                            ' Here Remarks is bound as given, without the trim and quote stripping
                            ' used for the cancel reason and the audit reason.
                            AddSampleParameter(cmd, .Remarks)
                            strQuery &= "             ?, "
                            AddSampleParameter(cmd, .MainPdCode)
                            strQuery &= "             ?, "
                            AddSampleParameter(cmd, .BillCnt)
                            strQuery &= "             ?) "
                            AddSampleParameter(cmd, .MultiHospitalCode)
                            cmd.CommandText = strQuery
                            Dim CntSamplecollectionLogIns As Integer = cmd.ExecuteNonQuery
                        End If


                    End If
                End With
            Next
            ' The commit comes only after every item has been processed; an exception on any item
            ' rolls back the items before it as well.
            tran.Commit()
            cn.Close()
            Return True
        Catch ex As Exception

            ' Rolls back the whole batch, then logs the method name, the message and the request
            ' URL before returning False.
            If tran IsNot Nothing Then tran.Rollback()
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' ensure that the command and connection are disposed
            ' of even if an exception occurs
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active, uncancelled collection rows of one bill, or of several bills when type
    ''' is "BRPrint", joined with bill line, test result, product group and description. Rows are
    ''' also limited to one lab outlet, and the sample type name comes from an outer join.
    ''' </summary>
    Function GetSampleCollectionData(ByVal BmcSlno As String, Optional ByVal lbcode As String = "", Optional ByVal type As String = "") As DataTable

        ' declaration of local variables
        Dim settings As New AppSettings

        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection

        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Try

            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strQuery = " SELECT SAMPLECOLLECTION.SMC_SLNO, "
            strQuery &= "       SAMPLECOLLECTION.SMC_DATE, "
            strQuery &= "       SAMPLECOLLECTION.SMC_TSCPDCODE, "
            strQuery &= "       NVL(SAMPLECOLLECTION.SMC_MARKED,'N') SMC_MARKED, "
            strQuery &= "       SAMPLECOLLECTION.BMC_SLNO, "
            strQuery &= "       SAMPLECOLLECTION.US_CODE, "
            strQuery &= "       SAMPLECOLLECTION.PD_CODE, "
            strQuery &= "       BILLDETL.BMC_CNT, "
            strQuery &= "       PRODESCRIPTION.PDC_DESC SUB,'' REASON,NVL(SMC_ACCEPTED,'N') SMC_ACCEPTED,NVL(TSC_ENTERED,'N') TSC_ENTERED,TESTRESULT.PG_CODE,PROGROUP.PGC_DESC,  "
            strQuery &= "       SAMPLETYPE.SMC_DESC Sample "
            strQuery &= " FROM SAMPLECOLLECTION, "
            strQuery &= "       BILLDETL, "
            strQuery &= "       PRODESCRIPTION, "
            strQuery &= "       TESTRESULT,PROGROUP,SAMPLETYPE "
            strQuery &= " WHERE     SAMPLECOLLECTION.BMC_SLNO = BILLDETL.BMC_SLNO "
            strQuery &= "       AND SAMPLECOLLECTION.PD_CODE = BILLDETL.PD_CODE  AND SAMPLECOLLECTION.BMC_CNT= BILLDETL.BMC_CNT "
            strQuery &= "       AND SAMPLECOLLECTION.SMC_TSCPDCODE = PRODESCRIPTION.PD_CODE "
            ' The Oracle (+) outer join keeps collection rows whose description has no sample
            ' type; their Sample column comes back null.
            strQuery &= "         AND (PRODESCRIPTION.SM_CODE = SAMPLETYPE.SM_CODE(+)) "
            strQuery &= "       AND TESTRESULT.BMC_SLNO = BILLDETL.BMC_SLNO "
            strQuery &= "       AND TESTRESULT.PD_CODE = BILLDETL.PD_CODE "
            strQuery &= "       AND SAMPLECOLLECTION.PD_CODE = TESTRESULT.PD_CODE "
            strQuery &= "       AND SAMPLECOLLECTION.SMC_TSCPDCODE = TESTRESULT.TSC_PDCODESUB "
            strQuery &= "       AND TESTRESULT.BMC_CNT = BILLDETL.BMC_CNT "
            strQuery &= "       AND TESTRESULT.PG_CODE = PROGROUP.PG_CODE "

            ' Both markers take the same outlet code, so a test matches if it either came from
            ' that outlet or belongs to it. With no lbcode the value comes from the session key
            ' "LbCode", which needs a live HttpContext.
            If lbcode <> "" Then
                strQuery &= "      AND (TESTRESULT.TSC_FRLABOUTLET = ? OR TESTRESULT.LABOUTLET = ?) "
                AddSampleParameter(cmd, lbcode.Trim)
                AddSampleParameter(cmd, lbcode.Trim)
            Else
                strQuery &= "       AND (TESTRESULT.TSC_FRLABOUTLET = ? OR TESTRESULT.LABOUTLET = ?) "
                AddSampleParameter(cmd, HttpContext.Current.Session("LbCode"))
                AddSampleParameter(cmd, HttpContext.Current.Session("LbCode"))
            End If

            ' The outlet parameters are bound before the bill parameters because their markers
            ' come first in the text. In "BRPrint" mode BmcSlno is a comma list whose items may be
            ' SQL-quoted: "'A1','B''2'" yields the values A1 and B'2, the markers "?,?", and the
            ' clause IN(?,?).
            If type = "BRPrint" Then
                Dim slnoMarkers As New List(Of String)
                For Each slno As String In BmcSlno.Split(","c)
                    Dim item As String = slno.Trim
                    ' Only items wrapped in single quotes on both ends are unwrapped and have
                    ' doubled quotes undone; bare items such as A1 pass through after trimming.
                    If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                        item = item.Substring(1, item.Length - 2).Replace("''", "'")
                    End If
                    slnoMarkers.Add("?")
                    AddSampleParameter(cmd, item)
                Next
                strQuery &= "       AND SAMPLECOLLECTION.BMC_SLNO IN(" & String.Join(",", slnoMarkers) & ") "
            Else

                strQuery &= "       AND SAMPLECOLLECTION.BMC_SLNO = ? "
                AddSampleParameter(cmd, BmcSlno.Trim)
            End If
            ' DeleteSampleNumber sets SMC_CANCEL to 'C', so cancelled samples drop out of this
            ' list.
            strQuery &= "       AND SMC_CANCEL IS NULL "

            cmd.CommandText = strQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' An empty DataTable means no matching rows; Nothing means the query failed and was
            ' logged.
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' ensure that the command and connection are disposed
            ' of even if an exception occurs
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the collection rows of one bill that are neither accepted nor cancelled, paired with
    ''' their test results for the given outlet, together with the sub-test description. MhCode is
    ''' accepted but not used in the query.
    ''' </summary>
    Function GetSampleCollectionDataForAcceptance(ByVal bmcslno As String, ByVal OutletCode As String, Optional ByVal MhCode As String = "") As DataTable
        Dim settings As New AppSettings

        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection

        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Try

            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strQuery = " SELECT SAMPLECOLLECTION.BMC_SLNO, "
            strQuery &= "       SAMPLECOLLECTION.SMC_SLNO, "
            strQuery &= "       SAMPLECOLLECTION.SMC_TSCPDCODE, "
            strQuery &= "       TESTRESULT.BMC_SLNO, "
            strQuery &= "       TESTRESULT.BMC_CNT, "
            strQuery &= "       TESTRESULT.PD_CODE, "
            strQuery &= "       TESTRESULT.TSC_PDCODESUB, "
            strQuery &= "       NVL (SMC_ACCEPTED, 'N') SMC_ACCEPTED, "
            strQuery &= "       SMD_ACCEPTEDDT, "
            strQuery &= "       SMC_ACCEPTEDUSCODE, "
            strQuery &= "       TSC_WORKLISTNO, "
            strQuery &= "       WG_CODE, "
            strQuery &= "       TSC_SMPACCEPTED, "
            strQuery &= "       TSD_SMPACCEPTEDDT, "
            ' WGC_DESC is returned as an empty literal, so this query never fills in the
            ' work-group name.
            strQuery &= "       '' WGC_DESC, "
            strQuery &= "       TESTREMARKS, "
            ' The scalar subquery looks up the sub-test description per row and returns null if no
            ' description row exists.
            strQuery &= "       TSC_WLCSLNO,(SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE = SAMPLECOLLECTION.SMC_TSCPDCODE) SUB "
            strQuery &= "  FROM SAMPLECOLLECTION, TESTRESULT "
            ' NVL turns a null acceptance flag into 'N' and a null cancel flag into 'N', so rows
            ' never accepted or never cancelled are included.
            strQuery &= " WHERE     NVL (SMC_ACCEPTED, 'N') = 'N' "
            strQuery &= "       AND NVL (SMC_CANCEL, 'N') <> 'C' "

            strQuery &= "       AND SAMPLECOLLECTION.BMC_SLNO = ? "
            ' bmcslno is bound without trimming, unlike the bill number in
            ' GetSampleCollectionData.
            AddSampleParameter(cmd, bmcslno)
            strQuery &= "       AND SAMPLECOLLECTION.BMC_SLNO = TESTRESULT.BMC_SLNO "
            strQuery &= "       AND SAMPLECOLLECTION.BMC_CNT = TESTRESULT.BMC_CNT "
            strQuery &= "       AND SAMPLECOLLECTION.PD_CODE = TESTRESULT.PD_CODE "
            strQuery &= "       AND SAMPLECOLLECTION.SMC_TSCPDCODE = TESTRESULT.TSC_PDCODESUB "
            ' Here the outlet must match LABOUTLET alone; the origin outlet column TSC_FRLABOUTLET
            ' is not checked as it is in GetSampleCollectionData.
            strQuery &= "       AND TESTRESULT.LABOUTLET = ? "
            AddSampleParameter(cmd, OutletCode)
            cmd.CommandText = strQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' ensure that the command and connection are disposed
            ' of even if an exception occurs
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the active work groups of a hospital and outlet with the product codes assigned to
    ''' each, one row per group and code pair, sorted by group description.
    ''' </summary>
    Function GetWorkGroupDetails(ByVal MhCode As String, ByVal Outlet As String) As DataTable
        Dim settings As New AppSettings

        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection

        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Try

            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strQuery = " SELECT WORKGROUPMAST.WG_CODE, WORKGROUPMAST.WGC_DESC, PD_CODE "
            strQuery &= "    FROM WORKGROUPMAST, WORKGROUPDETL "
            strQuery &= "   WHERE     (WORKGROUPMAST.WG_CODE = WORKGROUPDETL.WG_CODE) "
            strQuery &= "         AND (MH_CODE = ?) "
            ' MhCode and Outlet are bound in the same order as the MH_CODE and OU_CODE markers.
            AddSampleParameter(cmd, MhCode)
            strQuery &= "         AND (OU_CODE = ?) "
            AddSampleParameter(cmd, Outlet)
            strQuery &= "         AND (WGC_STATUS = 'Y') "
            strQuery &= "ORDER BY WORKGROUPMAST.WGC_DESC ASC "
            cmd.CommandText = strQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' ensure that the command and connection are disposed
            ' of even if an exception occurs
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the active work groups of a hospital and outlet with their alias, start character
    ''' and last issued number, without any join to the detail table.
    ''' </summary>
    Function GetWorkNo(ByVal MhCode As String, ByVal Outlet As String) As DataTable
        Dim settings As New AppSettings

        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection

        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Try

            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strQuery = " SELECT WG_CODE, "
            strQuery &= "       WGC_DESC, "
            strQuery &= "       WGC_ALIAS, "
            strQuery &= "       WGC_STARTCHAR, "
            ' NVL reports a group that has never issued a number as 0 instead of null.
            strQuery &= "       nvl(WGN_LASTNO,0) WGN_LASTNO "
            strQuery &= "  FROM WORKGROUPMAST "
            strQuery &= " WHERE (MH_CODE = ?) AND (OU_CODE = ?) AND (WGC_STATUS = 'Y')"
            AddSampleParameter(cmd, MhCode)
            AddSampleParameter(cmd, Outlet)
            cmd.CommandText = strQuery

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' ensure that the command and connection are disposed
            ' of even if an exception occurs
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the sample acceptance authorization flag of a hospital and returns it as text; a null
    ''' column value comes back as "N".
    ''' </summary>
    Function GetSampleAcceptAutorization(ByVal MhCode As String) As String
        Dim settings As New AppSettings

        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection

        Dim strQuery As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Try

            cn.ConnectionString = settings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strQuery = " SELECT NVL(MHC_SMPACEEPTAUTH,'N') FROM MULTIHOSPITAL WHERE MH_CODE=? "
            AddSampleParameter(cmd, MhCode)
            cmd.CommandText = strQuery

            ' When no hospital row matches, ExecuteScalar returns Nothing and the ToString call
            ' throws, so the method logs and returns Nothing instead of a flag.
            Dim Str As Object = cmd.ExecuteScalar()
            Return Str.ToString()
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' ensure that the command and connection are disposed
            ' of even if an exception occurs
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function


End Class
