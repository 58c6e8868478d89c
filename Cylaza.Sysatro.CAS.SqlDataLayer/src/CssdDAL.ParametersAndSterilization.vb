' Data access for the CSSD parameter and sterilization screens. Each public method creates its own
' OleDb connection from the AppSettings connection string. It runs one query, or a short
' read-then-write sequence, with positional "?" parameters, and disposes the command and
' connection in Finally. Reads return a DataTable or a scalar, and saves return a Boolean.
' SaveParameter writes the NURSEPARAM rows that GetGrid and GetOutletWiseDetails read, and
' SaveOtherParameter writes the MULTIHOSPITAL settings that GetHospitalWiseDetails reads back.
' Most failures are logged through SaveTextToFile and then turned into Nothing, 0 or False;
' ConfirmSterilizeBatchDuplication rethrows instead.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI.Page
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class CssdDAL

#Region "\n* \n* \n* Date Written:   \n* Description:   \n* Parameter     :   \n* Returns       :   \n* Changes       :   \n* Modified By   : \n* Date Modified : \n*"
    ''' <summary>
    ''' Reads the grace period in days from PSTPARAM, taking the largest PSN_DAYS when several rows
    ''' exist.
    ''' </summary>
    Public Function GetGracePeriod() As Integer
        Dim oAppsettings As New AppSettings
        Dim oDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oDBCommand As New System.Data.OleDb.OleDbCommand
        Dim GracePeriod As Integer

        Dim oObj As Object = New Object()
        Dim sSql As String = ""

        Try
            oDBConnection.ConnectionString = oAppsettings.GetConnectionString
            oDBConnection.Open()
            oDBCommand.Connection = oDBConnection


            ' NVL around MAX makes an empty PSTPARAM return 0 instead of NULL. The IsNothing check
            ' below covers a provider that returns no value at all.
            sSql = "SELECT NVL(MAX(PSN_DAYS), 0) " & _
                   "FROM PSTPARAM"
            oDBCommand.CommandText = sSql
            oObj = oDBCommand.ExecuteScalar

            If IsNothing(oObj) = True Then
                GracePeriod = 0
            Else
                ' Val parses the leading numeric text and CInt rounds it half-to-even. For example
                ' "14" gives 14, "2.5" gives 2, and text with no leading digits gives 0.
                GracePeriod = CInt(Val(Trim(oObj.ToString)))
            End If

            oDBConnection.Close()

            Return GracePeriod

        Catch ex As Exception
            ' The log entry names the class and method and reads
            ' HttpContext.Current.Request.RawUrl, so these methods expect to run inside an HTTP
            ' request. The same logging line recurs in the methods below.
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A grace period of zero and a failed query both give 0, so the caller cannot tell
            ' them apart from the return value.
            Return 0
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function

#End Region

#Region "\n* \n* \n* Date Written:   \n* Description:VB func to get the CSSD End return  the counts ele rows\n* Parameter     :   \n* Returns       :   \n* Changes       :   \n* Modified By   : \n* Date Modified : \n*"

    ''' <summary>
    ''' Counts sterilization master rows whose batch number matches, ignoring case and surrounding
    ''' spaces. A result above zero means the batch number is already in use.
    ''' </summary>
    Public Function ConfirmSterilizeBatchDuplication(ByVal BatchNum As String) As Int32

        Dim oAppsettings As New AppSettings
        Dim oDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oDBCommand As New System.Data.OleDb.OleDbCommand
        Dim nCount As Int32
        Dim sSql As String = ""
        Try

            oDBConnection.ConnectionString = oAppsettings.GetConnectionString
            oDBConnection.Open()
            oDBCommand.Connection = oDBConnection

            sSql = "select count(*) from  CSSDSTERILIZATIONMAST where " & _
                   "lower(STC_BATCHNO)=?"

            oDBCommand.CommandText = sSql
            ' Both sides are lowercased, so " Ab12 " is bound as "ab12" and matches a stored
            ' "AB12". Trim removes only leading and trailing spaces, not inner ones.
            oDBCommand.Parameters.AddWithValue("?", StrConv(Trim(BatchNum), VbStrConv.Lowercase))
            ' COUNT(*) always yields one row, so CInt always gets a number, and zero means no
            ' match.
            nCount = CInt(oDBCommand.ExecuteScalar)


            oDBConnection.Close()
            Return nCount
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An error is passed on to the caller, so it is not read as "no duplicate".
            Throw
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
#End Region

#Region "\n* CSSD\n* \n* Date Written:    \n* Description:   Outlet desc combo for outlet entry\n* Parameter     : HoCode  \n* Returns       :   \n* Changes       :   \n* Modified By   :  \n* Date Modified :  \n*"
    '' CSSD items OutletDESC details
    Public Function GetOutletHos(ByVal HoCode As String) As DataTable
        ' Lists active outlets of type 'C' that belong to one hospital code, as OU_CODE/OUC_DESC
        ' pairs.
        Dim oAppsettings As New AppSettings
        Dim oDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oDBCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataset As New DataTable

        Dim sSql As String = ""
        Try

            oDBConnection.ConnectionString = oAppsettings.GetConnectionString
            oDBConnection.Open()
            oDBCommand.Connection = oDBConnection
            sSql = "select OU_CODE,OUC_DESC from OUTLET where OUC_TYPE='C' AND OUC_STATUS='Y' AND " _
            & "OUC_MHCODE=?"
            oDBCommand.CommandText = sSql
            ' HoCode.ToString() throws when HoCode is Nothing. The exception is caught and logged,
            ' and because the Catch has no Return, the caller receives Nothing rather than an
            ' empty table.
            oDBCommand.Parameters.AddWithValue("?", HoCode.ToString())
            Using oDreader As OleDbDataReader = oDBCommand.ExecuteReader()
                oDataset.Load(oDreader)
            End Using
            ' No explicit Close is needed here, because disposing the connection in Finally closes
            ' it.
            Return oDataset
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
#End Region

#Region "Outlet Combo "

    ''' <summary>
    ''' Returns active pharmacy counters (PC_CNTRCODE, PCC_DESC) whose PCC_MHCODE equals the passed
    ''' code. The argument is compared with that hospital column, not with an outlet column.
    ''' </summary>
    Public Function GetPharmacy(ByVal OuCode As String) As DataTable
        Dim oAppsettings As New AppSettings
        Dim oDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oDBCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataset As New DataTable

        Dim sSql As String = ""
        Try

            oDBConnection.ConnectionString = oAppsettings.GetConnectionString
            oDBConnection.Open()
            oDBCommand.Connection = oDBConnection
            sSql = "select P.PC_CNTRCODE,P.PCC_DESC from PHCOUNTER P where P.PCC_STATUS='Y' and " _
            & "PCC_MHCODE=?"
            oDBCommand.CommandText = sSql
            ' As in GetOutletHos, an error is logged and the function ends returning Nothing.
            oDBCommand.Parameters.AddWithValue("?", OuCode.ToString())
            Using oDreader As OleDbDataReader = oDBCommand.ExecuteReader()
                oDataset.Load(oDreader)
            End Using
            Return oDataset
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
#End Region

#Region "\n* \n* \n* Date Written:  2/7/2017 \n* Date Written:  18/07/2017   \n* Description:   parameter\n* Parameter     :  \n* Returns       :   \n* Changes       :   \n* Modified By   :   \n* Date Modified : \n*"
    ''' <summary>
    ''' This saves the pharmacy counter for one outlet in NURSEPARAM, inserting or updating by
    ''' outlet code. It returns False on any error, and the error is logged.
    ''' </summary>
    Public Function SaveParameter(ByVal CSSDParameterDto As Core.SaveCSSD) As Boolean
        Dim objConnection As System.Data.OleDb.OleDbConnection
        Dim oAppsettings As New AppSettings
        objConnection = New System.Data.OleDb.OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim iMaxKey As Integer = 0
        Dim strSql As String = ""
        Dim iCount As Integer
        Try

            objConnection.ConnectionString = oAppsettings.GetConnectionString()
            objConnection.Open()
            oCommand.Connection = objConnection


            With CSSDParameterDto

                ' The outlet code decides between insert and update. If a row exists for it, the
                ' update path is taken and the stored NS_KEY replaces whatever key the caller
                ' supplied.
                strSql = "select count(*) from NURSEPARAM where OU_CODE=?"
                oCommand.CommandText = strSql
                oCommand.Parameters.AddWithValue("?", Trim(.OutletCode))
                iCount = CInt(oCommand.ExecuteScalar)

                If iCount > 0 Then
                    strSql = "select NS_KEY from NURSEPARAM where OU_CODE=?"
                    oCommand.CommandText = strSql
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", Trim(.OutletCode))
                    ' The key is written back into the caller's object, so after the call .NsKey
                    ' holds the stored key. If several rows share the outlet code, ExecuteScalar
                    ' takes the first row's key.
                    .NsKey = CStr(oCommand.ExecuteScalar)
                End If
                ' An insert needs both conditions: no row for the outlet and a blank key.
                ' Trim(Nothing) yields "", so a Nothing key counts as blank.
                If iCount = 0 AndAlso Len(Trim(.NsKey)) <= 0 Then 'Insert
                    ' to_number makes the maximum numeric, so stored keys "9" and "10" give 10
                    ' rather than "9". With a highest key of 41 the new row gets "42", and on an
                    ' empty table NVL yields 0, so the key is "1".
                    strSql = "select  nvl(max(to_number(NS_KEY)),0) NS_KEY from nurseparam "
                    oCommand.CommandText = strSql
                    ' OleDb binds "?" markers by position, in the order the parameters were added.
                    ' The outlet parameter left over from the count query must therefore be
                    ' cleared. The insert's three parameters are added without another Clear,
                    ' because the max query binds none.
                    oCommand.Parameters.Clear()
                    iMaxKey = CInt(oCommand.ExecuteScalar)
                    iMaxKey = iMaxKey + 1
                    strSql = "insert into NURSEPARAM (NS_KEY,OU_CODE,CN_PHCODE) values (?,?,?) "
                    oCommand.CommandText = strSql
                    ' The new key is stored as text. If(..., "") sends an empty string instead of
                    ' Nothing when the outlet or pharmacy code is missing.
                    oCommand.Parameters.AddWithValue("?", iMaxKey.ToString)
                    oCommand.Parameters.AddWithValue("?", If(.OutletCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(.PharmacyCode, ""))
                    oCommand.ExecuteNonQuery()

                ElseIf iCount > 0 AndAlso Len(Trim(.NsKey)) > 0 Then 'Update
                    ' OU_CODE is set to the same value the WHERE clause matches on, so in effect
                    ' only CN_PHCODE changes.
                    strSql = "Update NURSEPARAM set OU_CODE=?, " _
                            & "CN_PHCODE=? "

                    strSql += "  where NS_KEY=? and OU_CODE=?"
                    oCommand.CommandText = strSql
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", If(.OutletCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(.PharmacyCode, ""))
                    oCommand.Parameters.AddWithValue("?", If(.NsKey, ""))
                    ' Parameter order must follow the markers: outlet and pharmacy code for SET,
                    ' then key and outlet for WHERE.
                    oCommand.Parameters.AddWithValue("?", If(.OutletCode, ""))
                    oCommand.ExecuteNonQuery()
                Else
                    ' This branch is reached when no row exists for the outlet but the caller
                    ' passed a non-blank NsKey. The key is rejected, the error is logged, and the
                    ' method returns False.
                    Throw New Exception("Invalid NS Key")
                End If

            End With

            ' True only means no exception was raised; an update that matched no rows also returns
            ' True.
            Return True
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
#End Region

#Region "\n* \n* \n* Date Written:  2/7/2017 \n* Date Written:  18/07/2017   \n* Description:   to insert the values insert into MULTIHOSPITAL\n* Parameter     :  \n* Returns       :   \n* Changes       :   \n* Modified By   :   \n* Date Modified : \n*"
    ''' <summary>
    ''' This saves one hospital's approval, sterilization-end and remarks settings in
    ''' MULTIHOSPITAL. The row is created if MH_CODE is absent. It returns False on any error,
    ''' and the error is logged.
    ''' </summary>
    Public Function SaveOtherParameter(ByVal CSSDParameterDto As Core.SaveCSSD) As Boolean
        Dim objConnection As System.Data.OleDb.OleDbConnection
        Dim oAppsettings As New AppSettings
        objConnection = New System.Data.OleDb.OleDbConnection
        Dim oCommand As New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim iMaxKey As Integer = 0
        Dim strSql As String = ""
        Dim iCount As Integer
        Try

            objConnection.ConnectionString = oAppsettings.GetConnectionString()
            objConnection.Open()
            oCommand.Connection = objConnection


            With CSSDParameterDto

                ' The hospital code is trimmed for both the lookup and the write, so " H1" and
                ' "H1" address the same row.
                strSql = "select count(*) from MULTIHOSPITAL where MH_CODE=?"
                oCommand.CommandText = strSql
                oCommand.Parameters.AddWithValue("?", Trim(.mhcode))
                iCount = CInt(oCommand.ExecuteScalar)

                If iCount = 0 Then
                    strSql = "insert into MULTIHOSPITAL (MH_CODE," _
                        & "MHC_CSSDDAREQAPPROVAL," _
                        & "MHC_CSSDSTERIENDMETHOD," _
                        & "MHC_CSSDREMARKSFROMASTER " _
                        & ") values (?,?,?,?) "

                    oCommand.CommandText = strSql
                    ' Clearing drops the MH_CODE parameter from the count query, which would
                    ' otherwise be bound to the first marker of the insert.
                    oCommand.Parameters.Clear()
                    oCommand.Parameters.AddWithValue("?", Trim(.mhcode))
                    ' The three settings are stored as given, with Nothing replaced by an empty
                    ' string. GetHospitalWiseDetails later reads them back with NVL defaults.
                    oCommand.Parameters.AddWithValue("?", If(.DamageEntryApprovalandReject, ""))
                    oCommand.Parameters.AddWithValue("?", If(.SterlisationEnd, ""))
                    oCommand.Parameters.AddWithValue("?", If(.MasterRemarks, ""))
                    oCommand.ExecuteNonQuery()


                ElseIf iCount > 0 Then
                    strSql = "Update MULTIHOSPITAL set " _
                        & "MHC_CSSDDAREQAPPROVAL=? ," _
                        & "MHC_CSSDSTERIENDMETHOD= ?," _
                        & "MHC_CSSDREMARKSFROMASTER=?"

                    strSql += "  where MH_CODE=? "
                    oCommand.CommandText = strSql
                    oCommand.Parameters.Clear()
                    ' The markers are bound as the three settings first, then MH_CODE for the
                    ' WHERE clause. Reordering these lines would write values into the wrong
                    ' columns.
                    oCommand.Parameters.AddWithValue("?", If(.DamageEntryApprovalandReject, ""))
                    oCommand.Parameters.AddWithValue("?", If(.SterlisationEnd, ""))
                    oCommand.Parameters.AddWithValue("?", If(.MasterRemarks, ""))
                    oCommand.Parameters.AddWithValue("?", Trim(.mhcode))
                    oCommand.ExecuteNonQuery()

                Else
                    Throw New Exception("CSSD DAL save parameter error:")
                End If

            End With

            ' True means the insert or update ran without an exception; any failure is logged and
            ' reported as False.
            Return True
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
#End Region

#Region ""
    ''' <summary>
    ''' Returns the NURSEPARAM row for one outlet, joined to its outlet description and pharmacy
    ''' name. The joins are inner, so a row whose CN_PHCODE has no PHARMACY match is left out.
    ''' </summary>
    Public Function GetGrid(ByVal OutletCode As String) As DataTable
        Dim oAppsettings As New AppSettings
        Dim oDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oDBCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataset As New DataTable
        Dim sSql As String = ""
        Try

            oDBConnection.ConnectionString = oAppsettings.GetConnectionString
            oDBConnection.Open()
            oDBCommand.Connection = oDBConnection

            sSql += "SELECT "
            sSql += "  OUTLET.OUC_DESC, "
            sSql += "  NURSEPARAM.OU_CODE, "
            sSql += "  PHARMACY.PHC_NAME, "
            sSql += "  NURSEPARAM.CN_PHCODE "
            sSql += "FROM NURSEPARAM, "
            sSql += "  pharmacy, "
            sSql += "  OUTLET "
            sSql += "WHERE NURSEPARAM.OU_CODE=? "
            sSql += "AND NURSEPARAM.OU_CODE  =OUTLET.OU_CODE "
            sSql += "AND NURSEPARAM.CN_PHCODE=PHARMACY.PH_CODE"

            oDBCommand.CommandText = sSql
            ' If(OutletCode, "") binds an empty string when OutletCode is Nothing.
            oDBCommand.Parameters.AddWithValue("?", If(OutletCode, ""))
            Using oDreader As OleDbDataReader = oDBCommand.ExecuteReader()
                oDataset.Load(oDreader)
            End Using
            oDBConnection.Close()
            Return oDataset
        Catch ex As Exception


        Finally
            ' On an exception the Catch block does nothing. The function then ends returning
            ' Nothing and writes no log entry.
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
#End Region

#Region "\n* CSSD\n* \n* Date Written:    Modiified 2/7/2017  Modified 7/19/2012 \n* Description:    Grid for NurseParam\n* Parameter     : MHCode   \n* Returns       :   \n* Changes       :   \n* Modified By   :  \n* Date Modified : 18/07/2017\n*"
    '' NurseParameter grid
    Public Function GetOutletWiseDetails(Optional ByVal MHCode As String = "") As DataTable

        ' Builds the NURSEPARAM grid for one hospital. It lists each active type 'C' outlet that
        ' has a NURSEPARAM row, with its pharmacy counter, pharmacy outlet, lab counter and lab
        ' outlet codes and their names.
        Dim oAppsettings As New AppSettings
        Dim oDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oDBCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataset As New DataTable
        Dim sSql As String = ""
        Try
            oDBConnection.ConnectionString = oAppsettings.GetConnectionString
            oDBConnection.Open()
            oDBCommand.Connection = oDBConnection

            sSql = "SELECT distinct N.NS_KEY, O.OU_CODE, "
            sSql += "O.OUC_DESC, "
            sSql += "N.CN_PHCODE PharmacyCounterCode, "
            ' Each name comes from a correlated subquery rather than a join. A code with no
            ' matching row therefore gives a NULL name, while the outlet row itself is still
            ' returned.
            sSql += "(SELECT PCC_DESC "
            sSql += "FROM PHCOUNTER "
            sSql += "WHERE PC_CNTRCODE = N.CN_PHCODE) "
            sSql += "PharmacyCounterName, "
            sSql += "N.OU_PHCODE PharmacyOutletCode, "
            sSql += "(SELECT PHC_NAME "
            sSql += "FROM pharmacy "
            sSql += "WHERE PH_CODE =N.OU_PHCODE) "
            sSql += "PharmacyOutletName, "
            sSql += "N.CN_LABCODE LabCounterCode, "
            sSql += "(SELECT OUC_DESC "
            sSql += "FROM outlet "
            sSql += "WHERE OU_CODE = N.CN_LABCODE) "
            sSql += "LabCounterName, "
            sSql += "N.OU_LABCODE LabOutletCode, "
            sSql += "(SELECT OUC_DESC "
            sSql += "FROM outlet "
            sSql += "WHERE OU_CODE = N.OU_LABCODE) "
            sSql += "LabOutletName, "
            sSql += "N.TC_NEEDTHRATE, "
            sSql += "N.NSN_IDLETIME "
            ' DISTINCT folds back any repeated rows.
            sSql += "FROM outlet O, Nurseparam N "
            sSql += "WHERE     O.OUC_TYPE = 'C' "
            sSql += "AND O.OUC_STATUS = 'Y' "
            sSql += "AND O.OU_CODE = N.OU_CODE "
            sSql += "AND O.OUC_MHCODE = ? "
            oDBCommand.CommandText = sSql
            ' Trim turns both the optional default "" and Nothing into an empty string before
            ' binding.
            oDBCommand.Parameters.AddWithValue("?", Trim(MHCode))
            Using oDreader As OleDbDataReader = oDBCommand.ExecuteReader()
                oDataset.Load(oDreader)
            End Using


            oDBConnection.Close()
            Return oDataset
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing on error, rather than an empty table, lets a caller tell a failure
            ' apart from a hospital with no outlets.
            Return Nothing
        Finally
            ' Calling Close on a connection already closed in the Try does nothing, so this second
            ' Close before Dispose has no effect after success.
            oDBConnection.Close()
            oDBCommand.Dispose()
            oDBConnection.Dispose()
            oAppsettings = Nothing

        End Try
    End Function
#End Region

#Region ""
    ''' <summary>
    ''' Reads one hospital's CSSD settings from MULTIHOSPITAL; these are the values
    ''' SaveOtherParameter writes.
    ''' </summary>
    Public Function GetHospitalWiseDetails(Optional ByVal MHCode As String = "") As DataTable

        Dim oAppsettings As New AppSettings
        Dim oDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oDBCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataset As New DataTable
        Dim sSql As String = ""
        Try


            oDBConnection.ConnectionString = oAppsettings.GetConnectionString
            oDBConnection.Open()
            oDBCommand.Connection = oDBConnection


            ' NVL supplies defaults for NULL columns: 'N' for approval, 'M' for the end method and
            ' 'N' for remarks. The approval column comes back under the alias
            ' ENABLEDAMAGEENTRYAPPROVAL, so callers must read it by that name. An unknown MH_CODE
            ' gives an empty table, not a row of defaults.
            sSql = "SELECT nvl(MHC_CSSDDAREQAPPROVAL,'N') ENABLEDAMAGEENTRYAPPROVAL, nvl(MHC_CSSDSTERIENDMETHOD,'M') MHC_CSSDSTERIENDMETHOD,nvl(MHC_CSSDREMARKSFROMASTER,'N') MHC_CSSDREMARKSFROMASTER FROM MULTIHOSPITAL "
            sSql += " WHERE MH_CODE = ? "
            oDBCommand.CommandText = sSql
            oDBCommand.Parameters.AddWithValue("?", Trim(MHCode))
            Using oDreader As OleDbDataReader = oDBCommand.ExecuteReader()
                oDataset.Load(oDreader)
            End Using


            oDBConnection.Close()
            Return oDataset
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDBConnection.Close()
            oDBCommand.Dispose()
            oDBConnection.Dispose()
            oAppsettings = Nothing

        End Try
    End Function
#End Region

#Region "\n* Date Written:   \n* Description:   \n* Parameter     :  \n* Returns       :   \n* Changes       :   \n* Modified By   : \n* Date Modified : \n*"
    ''' <summary>
    ''' Lists sterilization type codes and descriptions. NVL(STC_STATUS,'N')='Y' keeps only rows
    ''' marked 'Y', so a NULL status is treated as inactive.
    ''' </summary>
    Public Function GetSteralitionProductionTypes() As DataTable

        Dim oAppsettings As New AppSettings
        Dim oDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oDBCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataset As New DataTable
        Dim sSql As String = ""
        Try


            oDBConnection.ConnectionString = oAppsettings.GetConnectionString
            oDBConnection.Open()
            oDBCommand.Connection = oDBConnection


            sSql += "SELECT STERILISATIONTYPES.ST_CODE, "
            sSql += "  STERILISATIONTYPES.STC_DESC "
            sSql += "FROM STERILISATIONTYPES "
            sSql += "WHERE NVL(STERILISATIONTYPES.STC_STATUS,'N')='Y'"

            ' The query has no markers, so the command runs with an empty Parameters collection.
            oDBCommand.CommandText = sSql
            Using oDreader As OleDbDataReader = oDBCommand.ExecuteReader()
                oDataset.Load(oDreader)
            End Using


            oDBConnection.Close()
            Return oDataset
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDBConnection.Close()
            oDBCommand.Dispose()
            oDBConnection.Dispose()
            oAppsettings = Nothing

        End Try
    End Function
#End Region

#Region ""
    ''' <summary>
    ''' Lists batch numbers issued to active type 'C' outlets that appear neither in
    ''' DEPTCONSUMPTIONDETL nor in RECALLEDKITS, optionally narrowed by a text filter.
    ''' </summary>
    Public Function GetCSSDBatchno(ByVal sFilter As String) As DataTable
        Dim oAppsettings As New AppSettings
        Dim oDBConnection As New System.Data.OleDb.OleDbConnection
        Dim oDBCommand As New System.Data.OleDb.OleDbCommand
        Dim oDataset As New DataTable
        Dim sSql As String = ""

        Try
            ' The clinical user is stored in the class-level sClinicalUser before the query;
            ' nothing else in this method reads it.
            sClinicalUser = oAppsettings.GetClinicalUser()

            oDBConnection.ConnectionString = oAppsettings.GetConnectionString
            oDBConnection.Open()
            oDBCommand.Connection = oDBConnection

            ' DISTINCT applies to all four columns together. One batch number can still appear on
            ' several rows if it was issued on several documents or lines.
            sSql += "SELECT DISTINCT ITC_BATCHNO,ITC_DOCNO,ITC_DOCTYPE,ITC_SLNO "
            sSql += "FROM DEPTISSUEDETL "
            sSql += "WHERE DEPTISSUEDETL.OU_CODE IN "
            sSql += "  (SELECT OU_CODE FROM OUTLET WHERE OUC_TYPE = 'C' AND OUC_STATUS = 'Y' "
            sSql += "  ) "
            sSql += "AND DEPTISSUEDETL.ITC_BATCHNO NOT IN "
            sSql += "  (SELECT ITC_BATCHNO FROM DEPTCONSUMPTIONDETL "
            sSql += "  ) "
            sSql += "AND DEPTISSUEDETL.ITC_BATCHNO NOT IN "
            sSql += "  (SELECT ITC_BATCHNO FROM RECALLEDKITS "
            sSql += "  ) "

            ' The filter clause and its one parameter are added together, so the single "?" always
            ' has exactly one bound value. A blank or Nothing filter adds neither and returns
            ' every eligible batch.
            If Len(Trim(sFilter)) > 0 Then
                sSql += "AND upper(DEPTISSUEDETL.ITC_BATCHNO)  like ? "
                ' The filter matches as a case-insensitive substring: "ab" becomes "%AB%" and
                ' matches "XAB12". Any % or _ the user types also acts as a wildcard.
                oDBCommand.Parameters.AddWithValue("?", "%" & sFilter.ToUpper & "%")
            End If
            ' ORDER BY is appended after the optional filter so that the WHERE clause stays
            ' complete before it.
            sSql += "ORDER BY ITC_BATCHNO"
            oDBCommand.CommandText = sSql
            Using oDreader As OleDbDataReader = oDBCommand.ExecuteReader()
                oDataset.Load(oDreader)
            End Using


            oDBConnection.Close()
            Return oDataset
        Catch ex As Exception
            oAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the other read methods, an error is logged and reported to the caller as
            ' Nothing.
            Return Nothing
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()

        End Try
    End Function

#End Region

End Class
