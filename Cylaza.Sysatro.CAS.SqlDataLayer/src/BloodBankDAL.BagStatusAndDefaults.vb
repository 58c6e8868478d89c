' Queries the blood bank tables through OleDb. It returns bag stock listings, the component bags
' split from a whole blood bag, the default outlet and bag-generation settings, and whether a bag
' number is already in use. Each method opens its own connection from AppSettings and binds any
' values as positional ? parameters in the order their markers appear in the SQL. Each method
' disposes the command and connection in Finally. On an exception a method logs the method name,
' message and request URL through SaveTextToFile and returns Nothing, so callers must treat
' Nothing as failure, not as an empty result.
Imports FentaVo.Sysatro.CAS.Core
Imports FentaVo.Sysatro.CAS.DataLayer
Imports system.Data.oledb
Imports System.Data.sqlclient
Imports System.Web
Partial Public Class BloodBankDAL

    ''' <summary>
    ''' Builds a filtered stock listing of component bags by joining each detail row to its header,
    ''' its component name and the discarding user. The caller's BagText is not a filter: it is
    ''' echoed back as the BagStatus column of every row.
    ''' </summary>
    Public Function GetBagsDetailsWithStatus(ByVal BagText As String, ByVal BagStatus As String, ByVal Component As String, ByVal frmDate As Date, ByVal toDate As Date, ByVal MHCODE As String) As DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim OleDbCommand As New OleDb.OleDbCommand
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim oDataTable As New DataTable
        Try
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString
            oledbconnection.Open()
            OleDbCommand.Connection = oledbconnection
            ' SlNo uses the same ordering as the final ORDER BY, so row 1 is the bag with the
            ' latest expiry date, with ties broken by the earliest process date.
            sqlstr = "SELECT ROW_NUMBER() OVER (ORDER BY D.BCSH_EXPIRYDATE DESC, H.BCSH_PROCESSDATE ASC) SlNo, "
            sqlstr += "D.BCSD_FINALBAGNO BagNo, "
            sqlstr += "D.BCSD_ISSUEDSTATUS StatusID, "
            sqlstr += "D.BCSD_COMPONENT ComponentCode, "
            sqlstr += "C.BCC_COMPONENTNAME ComponentName, "
            sqlstr += "'' ExtractedComponents, "
            sqlstr += "H.BCSH_PROCESSDATE StockedDate, "
            sqlstr += "D.BCSH_EXPIRYDATE ExpiryDate, "
            sqlstr += "? BagStatus, "
            ' OleDb ignores parameter names and binds by position, so this value must be added
            ' before the MH_CODE value because its ? comes first in the text. A Nothing BagText is
            ' sent as an empty string.
            OleDbCommand.Parameters.AddWithValue("?", If(BagText, ""))
            sqlstr += " NVL(D.BCSD_REMARKS,' ') Remarks ,"
            sqlstr += " D.BCSC_DISCARDDATE DiscardDate, "
            sqlstr += " NVL(U.USC_NAME,' ') DiscardBy "
            sqlstr += " FROM BloodComponentStockDetail D, "
            sqlstr += " BloodComponentStockHeader H, "
            sqlstr += " BloodComponent C, "
            sqlstr += " Users U "
            sqlstr += " WHERE D.BCSD_HEADERCODE = H.BCSH_PROCESSCODE "
            sqlstr += " AND C.BC_CODE = D.BCSD_COMPONENT and D.MH_CODE=? "
            OleDbCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            ' The Oracle (+) outer join keeps bags that have no discarding user, and NVL then
            ' shows a single space for DiscardBy and Remarks.
            sqlstr += " AND U.US_CODE (+)        = D.BCSC_DISCARDUSCODE "
            ' The label Discarded Items expands to the three codes D, U and E. Any other non-blank
            ' value is matched exactly as a single status code, and a blank status applies no
            ' status filter.
            If Trim(BagStatus) = "Discarded Items" Then
                sqlstr += " AND D.BCSD_ISSUEDSTATUS in('D','U','E') "
            ElseIf Len(Trim(BagStatus)) > 0 Then
                sqlstr += " AND D.BCSD_ISSUEDSTATUS =? "
                OleDbCommand.Parameters.AddWithValue("?", Trim(BagStatus))
            End If
            If Len(Trim(Component)) > 0 Then
                sqlstr += " AND D.BCSD_COMPONENT =? "
                OleDbCommand.Parameters.AddWithValue("?", Trim(Component))
            End If
            ' A Date equal to Nothing is DateTime.MinValue and means no bound. With both bounds
            ' set, the range runs from frmDate 00:00:00 to toDate 23:59:59, so day 1 to day 5
            ' covers five whole days. When BagStatus is M and both dates are set, none of the
            ' three branches match and no date filter applies, but a single bound still applies
            ' for M.
            If frmDate <> Nothing AndAlso toDate <> Nothing AndAlso BagStatus <> "M" Then
                sqlstr += "AND (H.BCSH_PROCESSDATE >= "
                ' The invariant culture keeps the dd/MM/yyyy text matching the TO_DATE mask
                ' whatever the server's regional settings are.
                sqlstr += "TO_DATE ('" & frmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sqlstr += "AND H.BCSH_PROCESSDATE <= "
                sqlstr += "TO_DATE ('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')) "
            ElseIf frmDate <> Nothing AndAlso toDate = Nothing Then
                sqlstr += "AND (H.BCSH_PROCESSDATE >= "
                sqlstr += "TO_DATE ('" & frmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')) "
            ElseIf frmDate = Nothing AndAlso toDate <> Nothing Then
                sqlstr += "AND (H.BCSH_PROCESSDATE <= "
                sqlstr += "TO_DATE ('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')) "
            End If
            sqlstr += "ORDER BY D.BCSH_EXPIRYDATE DESC, H.BCSH_PROCESSDATE ASC "
            OleDbCommand.CommandText = sqlstr
            ' Load copies every row into the DataTable before the reader closes, so the table
            ' stays usable after the connection is disposed in Finally.
            Using dr = OleDbCommand.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            Return oDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the component bags whose master bag number is the given whole blood bag within one
    ''' hospital code, numbered in ascending bag number order.
    ''' </summary>
    Public Function GetWholeBloodSubComponents(ByVal BagNo As String, ByVal MHCODE As String) As DataTable
        Dim objAppSettings As AppSettings = New AppSettings
        Dim OleDbCommand As New OleDb.OleDbCommand
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Dim oDataTable As New DataTable
        Try
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString
            oledbconnection.Open()
            OleDbCommand.Connection = oledbconnection
            sqlstr = "SELECT ROW_NUMBER () OVER (ORDER BY D.BCSD_FINALBAGNO ASC) SlNo, "
            sqlstr += "D.BCSC_FINALBAGNOMAST WholeBloodBag, "
            sqlstr += "D.BCSD_FINALBAGNO BagNO, "
            sqlstr += "C.BCC_COMPONENTNAME Component, "
            sqlstr += "D.BCSD_BLOODVOLUME Volume, "
            sqlstr += "D.BCSH_EXPIRYDATE ExpiryDate "
            sqlstr += "FROM BloodComponentStockDetail D, BloodComponent C "
            sqlstr += "WHERE D.BCSD_COMPONENT = C.BC_CODE AND D.BCSC_FINALBAGNOMAST = ? and D.MH_CODE=? "
            ' These are added in the same order as the two ? markers: the trimmed bag number
            ' first, then the hospital code.
            OleDbCommand.Parameters.AddWithValue("?", Trim(BagNo))
            OleDbCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            sqlstr += "ORDER BY D.BCSD_FINALBAGNO "
            OleDbCommand.CommandText = sqlstr
            Using dr = OleDbCommand.ExecuteReader()
                oDataTable.Load(dr)
            End Using
            Return oDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the default outlet code as a raw scalar. When the settings mark this as a central
    ''' hospital, the code is looked up per hospital; otherwise it is the single value from the
    ''' blood bank parameter table, and mhcode is not used.
    ''' </summary>
    Public Function DefaultOutLet(ByVal mhcode As String) As Object
        Dim objAppSettings As AppSettings = New AppSettings
        Dim OleDbCommand As New OleDb.OleDbCommand
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Try
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString
            oledbconnection.Open()
            OleDbCommand.Connection = oledbconnection
            Dim ss As New SettingsDAL
            Dim status As Boolean = ss.GetHospitalSettings("").CentralHospital
            If status = True Then
                sqlstr = "SELECT OU_CODE FROM BBDEFAULTBIILLCOUNTERS " + _
                         "WHERE BBDEFAULTBIILLCOUNTERS.MH_CODE=?"
                OleDbCommand.Parameters.AddWithValue("?", Trim(mhcode))
            Else
                sqlstr = "select nvl(MHC_DEFBBOUCODE, '') MHC_DEFBBOUCODE from BLOODBANKPARAMETER"
            End If
            OleDbCommand.CommandText = sqlstr
            ' ExecuteScalar returns the first column of the first row, or Nothing when the query
            ' finds no row, so a missing outlet and a failure both reach the caller as Nothing.
            Return OleDbCommand.ExecuteScalar()
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the bag number generation type from the blood bank parameter table. If that table
    ''' holds several rows, only the first row returned is used.
    ''' </summary>
    Public Function DefaultBagGenType() As Object
        Dim objAppSettings As AppSettings = New AppSettings
        Dim OleDbCommand As New OleDb.OleDbCommand
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Try
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString
            oledbconnection.Open()
            OleDbCommand.Connection = oledbconnection
            sqlstr = "select nvl(BSC_BAGGENTYPE, '') BSC_BAGGENTYPE from BLOODBANKPARAMETER"
            OleDbCommand.CommandText = sqlstr
            Return OleDbCommand.ExecuteScalar()
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Answers Y or N for whether a bag number already exists for a hospital: wb checks the
    ''' bleeding details table and cb checks the component stock table. The comparison is
    ''' case-sensitive.
    ''' </summary>
    Public Function ConfirmWhetherBagNumExists(ByVal BagNum As String, ByVal BagContent As String, ByVal MHCODE As String) As Object
        Dim objAppSettings As AppSettings = New AppSettings
        Dim OleDbCommand As New OleDb.OleDbCommand
        Dim oledbconnection As New OleDb.OleDbConnection
        Dim sqlstr As String = ""
        Try
            oledbconnection.ConnectionString = objAppSettings.GetConnectionString
            oledbconnection.Open()
            OleDbCommand.Connection = oledbconnection
            If BagContent = "wb" Then
                ' sign(0 - count) is -1 for any match and 0 for none. Three matching rows give -3,
                ' sign -1 and therefore Y, while zero rows give N.
                sqlstr = "select decode(sign(0-count(*)),-1,'Y','N') Result " + _
                         " from BloodBankBleedingDetails where BBBD_BAGNO=? and MH_CODE=?"
                OleDbCommand.Parameters.AddWithValue("?", Trim(BagNum))
                OleDbCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            ElseIf BagContent = "cb" Then
                sqlstr = "select decode(sign(0-count(*)),-1,'Y','N') Result " + _
                         " from BloodComponentStockDetail where BCSD_FINALBAGNO=? and MH_CODE=?"
                OleDbCommand.Parameters.AddWithValue("?", Trim(BagNum))
                OleDbCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            End If
            ' For any BagContent other than wb or cb, such as WB, the command text stays empty, so
            ' execution throws and the catch returns Nothing.
            OleDbCommand.CommandText = sqlstr
            Return OleDbCommand.ExecuteScalar()
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleDbCommand.Dispose()
            oledbconnection.Dispose()
        End Try
    End Function

End Class
