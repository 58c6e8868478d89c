' Reads blood-bank stock, cross-match reservation, lab technician and blood group data from the
' database with OleDb and Oracle-style SQL (TRUNC, SYSDATE, DECODE, XMLAGG, (+) joins). The
' methods share no state. Each one builds its own connection from AppSettings.GetConnectionString,
' writes its SQL as a string with positional ? placeholders, and loads the result into a DataTable
' or reads a single scalar. OleDb binds parameters by position, so in every method the
' AddWithValue calls must follow the same order as the ? marks in the finished text. On an
' exception most methods log through SaveTextToFile and return Nothing, while GetStockCount logs
' and rethrows. Every method disposes its command and connection in Finally.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.Sql
Imports Cylaza.Sysatro.CAS.CoreLogic
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Partial Public Class BloodBankDAL

#Region "BBCashcounter MODULE"
 ''' <summary>
 ''' Joins the default bill-counter table to Billcounter on OU_CODE and to multihospital on MH_CODE,
 ''' giving each mapping with its hospital and counter descriptions. Every row also carries a
 ''' constant column named checked with the value '1'. The query text has no placeholder, so no
 ''' parameter is bound.
 ''' </summary>
 Public Function GetHospitalBillcounterMappingInfo(ByVal _MHCODE As String) As DataTable
        Dim ReportAppSettings As New AppSettings
        Dim sqlConnection1 As OleDbConnection
        Dim cmd As New OleDbCommand
        sqlConnection1 = New OleDbConnection
        Dim _errorMsg As String = ""
        Dim dtProcess As New DataTable

        Try
            ' Every call reads the connection string again and opens its own connection, so no
            ' connection is held between methods.
            sqlConnection1.ConnectionString = ReportAppSettings.GetConnectionString
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            ' Despite its name, _errorMsg holds the SQL text. The pieces are appended in order and
            ' given to CommandText only once the statement is complete.
            _errorMsg = "SELECT BBDEFAULTBIILLCOUNTERS.OU_CODE, "
            _errorMsg += "BBDEFAULTBIILLCOUNTERS.MH_CODE, "
            _errorMsg += "MULTIHOSPITAL.MHC_DESC, "
            _errorMsg += "BILLCOUNTER.BCC_DESC, '1' checked "
            _errorMsg += "FROM BBDEFAULTBIILLCOUNTERS, Billcounter, multihospital "
            _errorMsg += "WHERE     BILLCOUNTER.OU_CODE = BBDEFAULTBIILLCOUNTERS.OU_CODE "
            _errorMsg += "AND MULTIHOSPITAL.MH_CODE = BBDEFAULTBIILLCOUNTERS.MH_CODE "

            cmd.CommandText = _errorMsg

            ' Load reads the whole result set. The Using block closes the reader before Finally
            ' disposes the command and the connection.
            Using reader = cmd.ExecuteReader()
                dtProcess.Load(reader)
            End Using

            Return dtProcess

        Catch er As Exception
            ' The log line holds the class name, method name, exception message and the raw URL of
            ' the current HTTP request. Returning Nothing lets callers tell a failure apart from
            ' an empty table.
            ReportAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & er.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, er, "", "")
            Return Nothing
        Finally
            ' Finally runs on success and on failure. Disposing the connection also closes it.
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try

    End Function
#End Region

#Region "StockReports"
    ''' <summary>
    ''' Counts unissued (status 'N') bags for each component name in one hospital, leaving out
    ''' expired bags. Both sides of the expiry test are truncated to whole days, so a bag expiring
    ''' at any hour today still counts. For example, three 'N' bags where one expired yesterday give
    ''' STOCK = 2. Components with no qualifying bags get no row.
    ''' </summary>
    Public Function GetAsOnStockSummary(ByVal _MHCODE As String) As DataTable
        Dim ReportAppSettings As New AppSettings
        Dim sqlConnection1 As OleDbConnection
        Dim cmd As New OleDbCommand
        sqlConnection1 = New OleDbConnection
        Dim _errorMsg As String = ""
        Dim dtProcess As New DataTable

        Try
            sqlConnection1.ConnectionString = ReportAppSettings.GetConnectionString
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            _errorMsg = "SELECT BLOODCOMPONENT.BCC_COMPONENTNAME COMPONENT, COUNT (*) STOCK "
            _errorMsg += "FROM BLOODCOMPONENT, BLOODCOMPONENTSTOCKDETAIL "
            _errorMsg += "WHERE BLOODCOMPONENT.BC_CODE = BLOODCOMPONENTSTOCKDETAIL.BCSD_COMPONENT "
            _errorMsg += "AND BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS = 'N' AND BLOODCOMPONENTSTOCKDETAIL.MH_CODE=? "
            ' If() turns a Nothing hospital code into an empty string so the parameter always has
            ' a value. The parameter is added right after the first ? is written, and the text
            ' appended later has no more placeholders, so the binding order holds.
            cmd.Parameters.AddWithValue("MH_CODE", If(_MHCODE, ""))
            _errorMsg += "AND  (TRUNC(BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) >=  TRUNC(SYSDATE)) "
            _errorMsg += "GROUP BY BLOODCOMPONENT.BCC_COMPONENTNAME ORDER BY BLOODCOMPONENT.BCC_COMPONENTNAME "
            cmd.CommandText = _errorMsg
            Using reader = cmd.ExecuteReader()
                dtProcess.Load(reader)
            End Using
            Return dtProcess

        Catch er As Exception
            ReportAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & er.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, er, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists each unissued, unexpired bag of one named component in one hospital. Each row shows
    ''' the bag label with its age, the blood group alias, the bleed date, the stock type, the
    ''' expiry date, the days left and the rack name.
    ''' </summary>
    Public Function GetAsOnComponentSummary(ByVal _MHCODE As String, ByVal _Component As String) As DataTable
        Dim ReportAppSettings As New AppSettings
        Dim sqlConnection1 As OleDbConnection
        Dim cmd As New OleDbCommand
        sqlConnection1 = New OleDbConnection
        Dim _errorMsg As String = ""
        Dim dtProcess As New DataTable

        Try
            sqlConnection1.ConnectionString = ReportAppSettings.GetConnectionString
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            _errorMsg = " SELECT BLOODCOMPONENT.BCC_COMPONENTNAME, "
            ' The bag label gets its age in whole days since the header's process date. A bag
            ' processed 3 days ago reads "BAGNO (3 days old)". A difference of 0, or a negative
            ' one, falls to the else branch and reads "(Today's stock)". The doubled quote escapes
            ' the apostrophe inside the SQL literal.
            _errorMsg += "case when (TRUNC (SYSDATE) - TRUNC ( BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSDATE) )>0 then  BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO||' ('||(TRUNC (SYSDATE) - TRUNC ( BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSDATE) )||' days old)' else  BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO||' ('||'Today''s stock)' end BCSD_FINALBAGNO, "
            ' This scalar subquery expects at most one bloodgroup row per BG_CODE. When no row
            ' matches, Bloodgroup is null, but the bag is still listed.
            _errorMsg += " (select BGC_ALIAS from bloodgroup where bloodgroup.BG_CODE= BLOODCOMPONENTSTOCKDETAIL.BCSH_BG_CODE) Bloodgroup, "
            _errorMsg += "BLOODCOMPONENTSTOCKDETAIL.BCSD_BLEEDDATE BLEEDEDON, "
            ' DECODE maps 'OS' and 'BS' to their labels. Any other category, null included,
            ' becomes 'NORMAL STOCK'.
            _errorMsg += "DECODE (BLOODCOMPONENTSTOCKHEADER.BCSH_CATEGORY, "
            _errorMsg += "'OS', 'OPENING STOCK', "
            _errorMsg += "'BS', 'BULK STOCK', "
            _errorMsg += "'NORMAL STOCK') "
            _errorMsg += "STOCKTYPE, "
            _errorMsg += "TRUNC (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) EXPIRYDATE, "
            ' Both dates are truncated, so a bag expiring tomorrow shows 1 and one expiring today
            ' shows 0. The expiry filter at the end keeps this value from going below 0.
            _errorMsg += "(TRUNC (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) - TRUNC (SYSDATE)) "
            _errorMsg += "DAYSLEFTFOREXPIRY, "
            _errorMsg += "BLOODBANKRACKS.BBRC_RACKNAME RACK "
            _errorMsg += "FROM BLOODCOMPONENT, "
            _errorMsg += "BLOODCOMPONENTSTOCKDETAIL, "
            _errorMsg += "BLOODCOMPONENTSTOCKHEADER, "
            _errorMsg += "BLOODBANKRACKS "
            _errorMsg += "WHERE BLOODCOMPONENT.BC_CODE = BLOODCOMPONENTSTOCKDETAIL.BCSD_COMPONENT "
            ' These are inner joins, so a bag with no matching rack or stock header row drops out
            ' of the list.
            _errorMsg += "AND BLOODBANKRACKS.BBRC_RACKID = BLOODCOMPONENTSTOCKDETAIL.BCSD_RACKID "
            _errorMsg += "AND BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSCODE = "
            _errorMsg += "BLOODCOMPONENTSTOCKDETAIL.BCSD_HEADERCODE "
            _errorMsg += "AND BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS = 'N' "
            _errorMsg += "AND BLOODCOMPONENTSTOCKDETAIL.MH_CODE =? "
            ' MH_CODE is bound first and the component name second, matching the order of the two
            ' ? marks in the WHERE clause.
            cmd.Parameters.AddWithValue("MH_CODE", If(_MHCODE, ""))
            _errorMsg += "AND BLOODCOMPONENT.BCC_COMPONENTNAME = ? "
            cmd.Parameters.AddWithValue("BCC_COMPONENTNAME", If(_Component, ""))
            _errorMsg += "AND TRUNC (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) >= "
            _errorMsg += "TRUNC (SYSDATE) "

            cmd.CommandText = _errorMsg

            Using reader = cmd.ExecuteReader()

                dtProcess.Load(reader)
            End Using

            Return dtProcess

        Catch er As Exception
            ReportAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & er.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, er, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Works like GetAsOnComponentSummary, but also returns BCSD_ISSUEDSTATUS and filters by a
    ''' caller-supplied list of statuses instead of the fixed 'N'.
    ''' </summary>
    Public Function GetAsOnComponentSummaryForStatisticsReport(ByVal _MHCODE As String, ByVal _Component As String, ByVal assignedStatus As String) As DataTable
        Dim ReportAppSettings As New AppSettings
        Dim sqlConnection1 As OleDbConnection
        Dim cmd As New OleDbCommand
        sqlConnection1 = New OleDbConnection
        Dim _errorMsg As String = ""
        Dim dtProcess As New DataTable

        Try
            sqlConnection1.ConnectionString = ReportAppSettings.GetConnectionString
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            _errorMsg = " SELECT BLOODCOMPONENT.BCC_COMPONENTNAME, "
            _errorMsg += "case when (TRUNC (SYSDATE) - TRUNC ( BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSDATE) )>0 then  BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO||' ('||(TRUNC (SYSDATE) - TRUNC ( BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSDATE) )||' days old)' else  BLOODCOMPONENTSTOCKDETAIL.BCSD_FINALBAGNO||' ('||'Today''s stock)' end BCSD_FINALBAGNO, "
            _errorMsg += " (select BGC_ALIAS from bloodgroup where bloodgroup.BG_CODE= BLOODCOMPONENTSTOCKDETAIL.BCSH_BG_CODE) Bloodgroup, "
            _errorMsg += "BLOODCOMPONENTSTOCKDETAIL.BCSD_BLEEDDATE BLEEDEDON, "
            _errorMsg += "DECODE (BLOODCOMPONENTSTOCKHEADER.BCSH_CATEGORY, "
            _errorMsg += "'OS', 'OPENING STOCK', "
            _errorMsg += "'BS', 'BULK STOCK', "
            _errorMsg += "'NORMAL STOCK') "
            _errorMsg += "STOCKTYPE, "
            _errorMsg += "TRUNC (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) EXPIRYDATE, "
            _errorMsg += "(TRUNC (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) - TRUNC (SYSDATE)) "
            _errorMsg += "DAYSLEFTFOREXPIRY, "
            _errorMsg += "BLOODBANKRACKS.BBRC_RACKNAME RACK,BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS "
            _errorMsg += "FROM BLOODCOMPONENT, "
            _errorMsg += "BLOODCOMPONENTSTOCKDETAIL, "
            _errorMsg += "BLOODCOMPONENTSTOCKHEADER, "
            _errorMsg += "BLOODBANKRACKS "
            _errorMsg += "WHERE BLOODCOMPONENT.BC_CODE = BLOODCOMPONENTSTOCKDETAIL.BCSD_COMPONENT "
            _errorMsg += "AND BLOODBANKRACKS.BBRC_RACKID = BLOODCOMPONENTSTOCKDETAIL.BCSD_RACKID "
            _errorMsg += "AND BLOODCOMPONENTSTOCKHEADER.BCSH_PROCESSCODE = "
            _errorMsg += "BLOODCOMPONENTSTOCKDETAIL.BCSD_HEADERCODE "
            ' Creates one ? per comma-separated status and strips spaces and surrounding single
            ' quotes from each value. For example, "'N', 'A'" yields "?, ?" bound to N and A.
            ' Nothing or an empty string still yields one placeholder bound to an empty value.
            Dim statusPlaceholders As New List(Of String)
            For Each statusValue As String In If(assignedStatus, "").Split(","c)
                statusPlaceholders.Add("?")
                ' Numbering the names keeps them distinct. Binding still goes by position, and
                ' these status parameters must be added before MH_CODE and the component because
                ' their placeholders come first in the text.
                cmd.Parameters.AddWithValue("BCSD_ISSUEDSTATUS" & statusPlaceholders.Count, statusValue.Trim().Trim("'"c))
            Next
            _errorMsg += "AND BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS in ( " & String.Join(", ", statusPlaceholders) & ") "
            _errorMsg += "AND BLOODCOMPONENTSTOCKDETAIL.MH_CODE =? "
            cmd.Parameters.AddWithValue("MH_CODE", If(_MHCODE, ""))
            _errorMsg += "AND BLOODCOMPONENT.BCC_COMPONENTNAME = ? "
            cmd.Parameters.AddWithValue("BCC_COMPONENTNAME", If(_Component, ""))
            _errorMsg += "AND TRUNC (BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) >= "
            _errorMsg += "TRUNC (SYSDATE) "

            cmd.CommandText = _errorMsg

            Using reader = cmd.ExecuteReader()

                dtProcess.Load(reader)
            End Using

            Return dtProcess

        Catch er As Exception
            ReportAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & er.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, er, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts status 'A', unexpired bags for one hospital as a single integer. Len returns 0 for
    ''' both Nothing and "", so either value skips the component filter and counts every component
    ''' together.
    ''' </summary>
    Public Function GetStockCount(ByVal _MHCODE As String, ByVal _Component As String) As Integer
        Dim ReportAppSettings As New AppSettings
        Dim sqlConnection1 As OleDbConnection
        Dim cmd As New OleDbCommand
        sqlConnection1 = New OleDbConnection
        Dim reader As OleDbDataReader
        Dim _errorMsg As String = ""
        Dim dtProcess As New DataTable

        Try
            sqlConnection1.ConnectionString = ReportAppSettings.GetConnectionString
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            _errorMsg = "SELECT COUNT (*) STOCK "
            _errorMsg += "FROM BLOODCOMPONENT, BLOODCOMPONENTSTOCKDETAIL "
            _errorMsg += "WHERE BLOODCOMPONENT.BC_CODE = BLOODCOMPONENTSTOCKDETAIL.BCSD_COMPONENT "
            _errorMsg += "AND BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS = 'A'  "
            _errorMsg += "AND BLOODCOMPONENTSTOCKDETAIL.MH_CODE = ? "
            cmd.Parameters.AddWithValue("MH_CODE", If(_MHCODE, ""))
            _errorMsg += "AND  TRUNC(BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) >=  TRUNC(SYSDATE) "
            ' The component parameter is added only when its placeholder is added, which keeps the
            ' parameters and ? marks equal in number and order.
            If Len(_Component) <> 0 Then
                _errorMsg += "AND BLOODCOMPONENT.BCC_COMPONENTNAME = ? "
                cmd.Parameters.AddWithValue("BCC_COMPONENTNAME", _Component)
            End If
            cmd.CommandText = _errorMsg

            ' COUNT(*) always returns exactly one row, so the scalar is never null here. On
            ' failure the error is logged and rethrown, so it is not mistaken for no stock.
            Return CInt(cmd.ExecuteScalar)

        Catch er As Exception
            ReportAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & er.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, er, "", "")
            Throw
        Finally
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per component with status 'A', unexpired bags. STOCK is a display label such
    ''' as "NAME : 4" and CNT is the same count as a number. Components with no qualifying bags get
    ''' no row.
    ''' </summary>
    Public Function GetStockDescCount(ByVal _MHCODE As String, ByVal _Component As String) As DataTable
        Dim ReportAppSettings As New AppSettings
        Dim sqlConnection1 As OleDbConnection
        Dim cmd As New OleDbCommand
        sqlConnection1 = New OleDbConnection
        Dim _errorMsg As String = ""
        Dim dtProcess As New DataTable

        Try
            sqlConnection1.ConnectionString = ReportAppSettings.GetConnectionString
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            _errorMsg = " SELECT BLOODCOMPONENT.BCC_COMPONENTNAME||' : '||COUNT (*) STOCK, COUNT (*) CNT  "
            _errorMsg += "FROM BLOODCOMPONENT, BLOODCOMPONENTSTOCKDETAIL "
            _errorMsg += "WHERE BLOODCOMPONENT.BC_CODE = BLOODCOMPONENTSTOCKDETAIL.BCSD_COMPONENT "
            _errorMsg += "AND BLOODCOMPONENTSTOCKDETAIL.BCSD_ISSUEDSTATUS = 'A'  "
            _errorMsg += "AND BLOODCOMPONENTSTOCKDETAIL.MH_CODE = ? "
            cmd.Parameters.AddWithValue("MH_CODE", If(_MHCODE, ""))
            _errorMsg += "AND  TRUNC(BLOODCOMPONENTSTOCKDETAIL.BCSH_EXPIRYDATE) >=  TRUNC(SYSDATE)  "
            _errorMsg += "group by BLOODCOMPONENT.BCC_COMPONENTNAME ORDER BY BLOODCOMPONENT.BCC_COMPONENTNAME "

            cmd.CommandText = _errorMsg

            Using reader = cmd.ExecuteReader()
                dtProcess.Load(reader)
            End Using

            Return dtProcess


        Catch er As Exception
            ReportAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & er.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, er, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Has no As clause, so it returns Object, which is the DataTable or Nothing. Gives one row per
    ''' unprocessed cross-match reservation of a patient, with the patient's name and the requested
    ''' components folded into one string.
    ''' </summary>
    Public Function GetLoadCrossMatchMarking(ByVal PtNo As String)
        Dim ReportAppSettings As New AppSettings
        Dim sqlConnection1 As OleDbConnection
        Dim cmd As New OleDbCommand
        sqlConnection1 = New OleDbConnection
        Dim _errorMsg As String = ""
        Dim dtProcess As New DataTable


        Try
            sqlConnection1.ConnectionString = ReportAppSettings.GetConnectionString
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            _errorMsg = " SELECT BLOODCRSMATCHRESERVATION.BR_CODE, "
            _errorMsg += "         BLOODCRSMATCHRESERVATION.BRC_PROCESSED, "
            _errorMsg += "         BLOODCRSMATCHRESERVATION.BRC_SLNO, "
            _errorMsg += "         BLOODCRSMATCHRESERVATION.BSC_BAGNO, "
            ' Joins the salutation alias and the patient name with a dot. INITCAP then capitalizes
            ' the first letter of each word, so "MR.ABC" becomes "Mr.Abc".
            _errorMsg += "        INITCAP( ( SELECT  (salutation.sac_alias || '.' || patient.PTC_PTNAME) "
            _errorMsg += "           FROM patient,salutation "
            _errorMsg += "          WHERE PATIENT.PT_NO = BLOODCRSMATCHRESERVATION.PT_NO and salutation.sa_code = PATIENT.SA_CODE"
            _errorMsg += "           ) ) PTC_PTNAME, "
            ' XMLAGG joins the component texts of a group, each followed by a comma, and
            ' EXTRACT('//text()') flattens them to plain text. INSTR(..., ',', -1) finds the last
            ' comma, and SUBSTR keeps everything before it. For example, "A-nbsp-2,B-nbsp-1,"
            ' becomes "A-nbsp-2,B-nbsp-1". Only component R001 gets its RBC type name in brackets,
            ' and '-nbsp-' is literal text placed before the pints.
            _errorMsg += "         SUBSTR ( "
            _errorMsg += "            TRIM ( "
            _errorMsg += "               XMLAGG ( "
            _errorMsg += "                  XMLELEMENT ( "
            _errorMsg += "                     E, "
            _errorMsg += "                     TRIM ( "
            _errorMsg += "                        DECODE ( "
            _errorMsg += "                           BloodComponent.BC_CODE, "
            _errorMsg += "                           'R001',    BloodComponent.BCC_COMPONENTNAME "
            _errorMsg += "                                   || '(' "
            _errorMsg += "                                   || TRIM (BloodRBCTypes.BRT_TYPENAME) "
            _errorMsg += "                                   || ')', "
            _errorMsg += "                           BloodComponent.BCC_COMPONENTNAME) "
            _errorMsg += "                        || '-nbsp-' "
            _errorMsg += "                        || BloodRequestDTL.BRD_PINTS), "
            _errorMsg += "                     ',').EXTRACT ('//text()'))), "
            _errorMsg += "            1, "
            _errorMsg += "            INSTR ( "
            _errorMsg += "               TRIM ( "
            _errorMsg += "                  XMLAGG ( "
            _errorMsg += "                     XMLELEMENT ( "
            _errorMsg += "                        E, "
            _errorMsg += "                        TRIM ( "
            _errorMsg += "                           DECODE ( "
            _errorMsg += "                              BloodComponent.BC_CODE, "
            _errorMsg += "                              'R001',    BloodComponent.BCC_COMPONENTNAME "
            _errorMsg += "                                      || '(' "
            _errorMsg += "                                      || TRIM (BloodRBCTypes.BRT_TYPENAME) "
            _errorMsg += "                                      || ')', "
            _errorMsg += "                              BloodComponent.BCC_COMPONENTNAME) "
            _errorMsg += "                           || '-nbsp-' "
            _errorMsg += "                           || BloodRequestDTL.BRD_PINTS), "
            _errorMsg += "                        ',').EXTRACT ('//text()'))), "
            _errorMsg += "               ',', "
            _errorMsg += "               -1) "
            _errorMsg += "            - 1) "
            _errorMsg += "            RequstedComponents, "
            _errorMsg += "         BRD_DATE "
            _errorMsg += "    FROM BLOODCRSMATCHRESERVATION, "
            _errorMsg += "         BloodComponent, "
            _errorMsg += "         BloodRequestDTL, "
            _errorMsg += "         BloodRequestHDR, "
            _errorMsg += "         BloodRBCTypes "
            _errorMsg += "   WHERE     BLOODCRSMATCHRESERVATION.BR_CODE = BLOODREQUESTHDR.BR_CODE "
            _errorMsg += "         AND BloodRequestHDR.BR_CODE = BloodRequestDTL.BRD_BRCODE "
            _errorMsg += "         AND BLOODCOMPONENT.BC_CODE = BLOODREQUESTDTL.BRD_COMPONENT "
            ' The (+) outer join keeps components that have no RBC type row; for R001 the brackets
            ' are then empty. The <> 'Y' test also leaves out reservations whose BRC_PROCESSED is
            ' null.
            _errorMsg += "         AND BLOODCOMPONENT.BC_CODE = BLOODRBCTYPES.BRT_COMPONENTCODE(+) and BLOODCRSMATCHRESERVATION.BRC_PROCESSED<>'Y' "
            _errorMsg += "         AND BLOODCRSMATCHRESERVATION.PT_NO = ? "
            ' Trim is called on PtNo directly, so Nothing raises an exception here. That exception
            ' is caught and logged, and the method returns Nothing.
            cmd.Parameters.AddWithValue("PT_NO", PtNo.Trim())
            ' Grouping on the reservation columns folds the request detail rows of each
            ' reservation into one output row, which the aggregated component string needs.
            _errorMsg += "GROUP BY BLOODCRSMATCHRESERVATION.BR_CODE, "
            _errorMsg += "         BLOODCRSMATCHRESERVATION.BRC_PROCESSED, "
            _errorMsg += "         BLOODCRSMATCHRESERVATION.BRC_SLNO, "
            _errorMsg += "         BLOODCRSMATCHRESERVATION.BSC_BAGNO, "
            _errorMsg += "         BRD_DATE, "
            _errorMsg += "         BLOODCRSMATCHRESERVATION.PT_NO "

            cmd.CommandText = _errorMsg

            Using reader = cmd.ExecuteReader()
                dtProcess.Load(reader)
            End Using

            Return dtProcess

        Catch er As Exception
            ReportAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & er.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, er, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the lab technician code and description linked to one user, only when that
    ''' technician's status is 'Y'. It returns an empty table when there is no such link and Nothing
    ''' on error, including when US_CODE is Nothing.
    ''' </summary>
    Public Function GetDefaultLabTechnician(ByVal US_CODE As String) As DataTable
        Dim ReportAppSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim sqlConnection1 As New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As New DataTable
        Dim _errorMsg As String = ""
        Dim sqlString As String = ""


        Try
            sqlConnection1.ConnectionString = ReportAppSettings.GetConnectionString
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            _errorMsg = " select USERS.LT_CODE,LABTECHNICIAN.LTC_DESC from users,labtechnician where labtechnician.LTC_STATUS = 'Y' and  USERS.LT_CODE=LABTECHNICIAN.LT_CODE and  USERS.us_code=? "
            cmd.Parameters.AddWithValue("US_CODE", US_CODE.Trim())
            cmd.CommandText = _errorMsg
            Using reader = cmd.ExecuteReader()


                dt.Load(reader)
            End Using
            sqlConnection1.Close()
            Return dt
        Catch er As Exception
            ReportAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & er.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, er, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Has no As clause, so it returns Object. Looks up the BG_CODE of a blood group by name and Rh
    ''' type. The VB Trim and UCase functions turn Nothing into "" and make the match
    ''' case-insensitive on the input side, so " ab " is sent as "AB".
    ''' </summary>
    Public Function GetBloodGroupExistStatus(ByVal GroupName As String, ByVal Polarity As String)
        Dim ReportAppSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim sqlConnection1 As New OleDbConnection
        cmd = New OleDbCommand
        Dim dt As New DataTable
        Dim reader As IDataReader
        Dim bgCode As Object
        Dim sqlString As String = ""


        Try
            sqlConnection1.ConnectionString = ReportAppSettings.GetConnectionString
            sqlConnection1.Open()
            cmd.Connection = sqlConnection1
            sqlString = "select BLOODGROUP.BG_CODE from bloodgroup where BLOODGROUP.BGC_NAME=? and BLOODGROUP.BGC_RHTYPE=?"
            cmd.Parameters.AddWithValue("BGC_NAME", UCase(Trim(GroupName)))
            cmd.Parameters.AddWithValue("BGC_RHTYPE", UCase(Trim(Polarity)))
            cmd.CommandText = sqlString

            ' ExecuteScalar returns the first column of the first row, or Nothing when no row
            ' matches. Because the Catch also returns Nothing, a caller cannot tell "not found"
            ' from a failure by the result alone.
            bgCode = cmd.ExecuteScalar()
            sqlConnection1.Close()
            Return bgCode
        Catch er As Exception
            ReportAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & er.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, er, "", "")
            Return Nothing
        Finally

            cmd.Dispose()
            sqlConnection1.Dispose()
        End Try
    End Function
#End Region

End Class
