' Provides two blood-bank component-stock lookups that each open their own OLE DB connection from
' AppSettings, build an Oracle-syntax query with positional "?" parameters, load the reader into a
' new DataTable and dispose the command and connection in Finally. GetComponentWiseDetails lists
' unissued component bags whose expiry day is today or later, with optional case-insensitive
' substring filters. GetBloodComponentHeaderInfo reads component stock header rows by process code
' or bleed code within one MH_CODE. On any exception both log through SaveTextToFile and return
' Nothing, so callers must handle Nothing as well as an empty table.
Option Strict Off

Imports Cylaza.CAS.Logger
Imports System.Data.OleDb
Imports System.Data.sqlclient
Imports System.Web
Imports System.Reflection

Partial Public Class BloodBankDAL

#Region " Routies "


    ''' <summary>
    ''' This function is used to get component wise blood bank details for Bulding Issue Barcode Order
    ''' </summary>
    ''' <param name="ProcessCode">Optional: </param>
    ''' <param name="BleedCode">Optional :</param>
    ''' <param name="BloodGroup">Optional :</param>
    ''' <param name="WholeBloodBagNo">Optional :</param>
    ''' <param name="Component">Optional  :</param>
    ''' <param name="ComponentBloodBagNo">Optional :</param>
    ''' <param name="LabTechnican">Optional :</param>
    ''' <param name="MHCODE">Optional :</param>
    ''' <returns>BloodStock details in a table</returns>
    ''' <remarks>Criteria  : BCSD_ISSUEDSTATUS='N'  and Trunc(BCSH_EXPIRYDATE) >= Trunc(SysDate)</remarks>
    Public Function GetComponentWiseDetails(Optional ByVal ProcessCode As String = "",
                                      Optional ByVal BleedCode As String = "",
                                      Optional ByVal BloodGroup As String = "",
                                      Optional ByVal WholeBloodBagNo As String = "",
                                      Optional ByVal Component As String = "",
                                      Optional ByVal ComponentBloodBagNo As String = "",
                                      Optional ByVal LabTechnican As String = "",
                                      Optional ByVal MHCODE As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim daSelectCommand As OleDbCommand = New OleDbCommand
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim strQuery As String = ""

        dtResult = New DataTable
        Try
            dbConnection.ConnectionString = objAppSettings.GetConnectionString()
            dbConnection.Open()
            daSelectCommand.Connection = dbConnection
            strQuery = "select CD.BCSD_HEADERCODE ProcessCode, CD.BCSD_SORTORDER SerialCode, BD.BBBD_BLEEDEDCODE BleedCode, "
            strQuery += "G.BGC_ALIAS BloodGroup, BD.BBBD_BAGNO WholeBloodBagNo,CD.BCSD_COMPONENT ComponentCode, "
            ' For alias RBC the displayed name becomes the alias plus the trimmed, initcapped RBC
            ' type name, so type name "X" gives "RBC (X)". Every other alias is returned
            ' unchanged.
            strQuery += "decode(CM.BCC_ALIAS,'RBC',CM.BCC_ALIAS||' ('||initcap(trim(BT.BRT_TYPENAME ))||')',CM.BCC_ALIAS) Component,"
            strQuery += "CD.BCSD_FINALBAGNO ComponentBagNo,CD.BCSD_BLOODVOLUME BloodVolume,trunc(CD.BCSH_EXPIRYDATE) ExpiryDate ,"
            strQuery += "nvl(CD.BCSD_REMARKS,'--') Remarks, trunc(CH.BCSH_PROCESSDATE) ProcessedDate,initcap(L.LTC_DESC) ProcessedBy, "
            strQuery += "nvl(upper(R.BBRC_RACKNAME),'--') Rack "
            strQuery += "from BloodComponentStockDetail CD, BloodComponent  CM, BloodComponentStockHeader CH, BloodBankBleedingDetails BD,"
            strQuery += "BloodRBCTypes BT, LabTechnician L, Donorlist D, BLOODGROUP G, BLOODBANKRACKS R "
            strQuery += "where CD.BCSD_COMPONENT=CM.BC_CODE and CH.BCSH_PROCESSCODE=CD.BCSD_HEADERCODE "
            ' The (+) outer join keeps components with no RBC type row. Their type name is then
            ' null, which Oracle concatenates as empty, so such an RBC row shows "RBC ()".
            strQuery += "and CH.BCSH_BLEEDCODE=BD.BBBD_BLEEDEDCODE and BT.BRT_TYPECODE(+)=CD.BCSD_TYPE "
            strQuery += "and L.LT_CODE=CH.BCSH_PROCESSBY and D.DNC_CODE=BD.BBBD_DONORID and G.BG_CODE=D.DNC_GROUP "
            ' Rack is outer-joined as well, and the nvl above shows '--' when no rack matches.
            ' Truncating both sides compares whole days, so a bag expiring today is still listed.
            strQuery += "and R.BBRC_RACKID(+)=CD.BCSD_RACKID AND  TRUNC(CD.BCSH_EXPIRYDATE) >=  TRUNC(SYSDATE) "
            strQuery += "AND CD.BCSD_ISSUEDSTATUS='N' "
            ' OLE DB binds "?" markers by position, not by name, so each filter appends its marker
            ' and adds its parameter in the same order. A value made only of spaces passes the
            ' Length check and becomes "%%", which matches every non-null value. For example,
            ' BleedCode " ab " becomes "%AB%".
            If ProcessCode.Length > 0 Then
                strQuery = strQuery & " and upper(CD.BCSD_HEADERCODE) like ?"
                daSelectCommand.Parameters.AddWithValue("ProcessCode", "%" & ProcessCode.Trim.ToUpper & "%")
            End If
            If BleedCode.Length > 0 Then
                strQuery = strQuery & " and upper(BD.BBBD_BLEEDEDCODE) like ?"
                daSelectCommand.Parameters.AddWithValue("BleedCode", "%" & BleedCode.Trim.ToUpper & "%")
            End If
            If BloodGroup.Length > 0 Then
                strQuery = strQuery & " and upper(G.BGC_ALIAS) like ?"
                daSelectCommand.Parameters.AddWithValue("BloodGroup", "%" & BloodGroup.Trim.ToUpper & "%")
            End If

            If WholeBloodBagNo.Length > 0 Then
                strQuery = strQuery & " and upper(BD.BBBD_BAGNO) like ?"
                daSelectCommand.Parameters.AddWithValue("WholeBloodBagNo", "%" & WholeBloodBagNo.Trim.ToUpper & "%")
            End If
            ' The filter repeats the display decode so it matches the text the user sees. For
            ' example, "rbc" matches every RBC row whatever its type.
            If Component.Length > 0 Then
                strQuery = strQuery & " and upper(decode(CM.BCC_ALIAS,'RBC',CM.BCC_ALIAS||' ('||initcap(trim(BT.BRT_TYPENAME ))||')',CM.BCC_ALIAS)) like ?"
                daSelectCommand.Parameters.AddWithValue("Component", "%" & Component.Trim.ToUpper & "%")
            End If

            If ComponentBloodBagNo.Length > 0 Then
                strQuery = strQuery & " and upper(CD.BCSD_FINALBAGNO) like ?"
                daSelectCommand.Parameters.AddWithValue("ComponentBloodBagNo", "%" & ComponentBloodBagNo.Trim.ToUpper & "%")
            End If
            If LabTechnican.Length > 0 Then
                strQuery = strQuery & " and upper(L.LTC_DESC) like ?"
                daSelectCommand.Parameters.AddWithValue("LabTechnican", "%" & LabTechnican.Trim.ToUpper & "%")
            End If
            ' Len returns 0 for Nothing, so a missing MHCODE adds no filter. Unlike the filters
            ' above, this one is an exact, uppercased match.
            If Len(MHCODE) > 0 Then
                strQuery = strQuery & " and upper(CD.MH_CODE) = ? "
                daSelectCommand.Parameters.AddWithValue("MHCODE", Trim(MHCODE.ToUpper))
            End If
            ' to_number makes header codes sort numerically, so "10" sorts above "9" in this
            ' descending order rather than below it as text would.
            strQuery += " order by to_number(CD.BCSD_HEADERCODE) desc,CD.BCSD_SORTORDER asc"
            daSelectCommand.CommandText = strQuery
            ' The reader is closed before the table is returned. The command and connection are
            ' released in Finally on both the success and the failure path.
            Using objDataReader As OleDbDataReader = daSelectCommand.ExecuteReader()
                dtResult.Load(objDataReader)
            End Using

            Return dtResult
        Catch ex As System.Exception

            objAppSettings.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")

            ' Callers get Nothing rather than a partial or empty table when the query or the
            ' connection fails.
            Return Nothing
        Finally
            daSelectCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the component stock header, its processing date and processor, and the technician
    ''' description for one code within one MH_CODE. It uses the same connection, logging and
    ''' disposal pattern as GetComponentWiseDetails.
    ''' </summary>
    Public Function GetBloodComponentHeaderInfo(ByVal checkingCode As String, ByVal ForWholeBloodBagSeperation As Boolean, MHCODE As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtResult As DataTable
        Dim daSelectCommand As OleDbCommand = New OleDbCommand
        Dim dbConnection As OleDbConnection = New OleDbConnection
        Dim strQuery As String = ""

        dtResult = New DataTable
        Try
            dbConnection.ConnectionString = objAppSettings.GetConnectionString()
            dbConnection.Open()
            daSelectCommand.Connection = dbConnection
            ' The flag selects which header column checkingCode is compared to: the process code
            ' when True, the bleed code otherwise. Both branches use exact, case-sensitive
            ' matches.
            If ForWholeBloodBagSeperation = True Then
                ' The outer join on LabTechnician keeps the header even when its processor has no
                ' technician row, leaving LTC_DESC null.
                strQuery = "select B.BCSH_PROCESSCODE,B.BCSH_PROCESSDATE,B.BCSH_PROCESSBY, L.LTC_DESC from BloodComponentStockHeader B, LabTechnician L where L.LT_CODE(+)=B.BCSH_PROCESSBY and B.BCSH_PROCESSCODE=? and MH_CODE=?"
            Else
                strQuery = "select B.BCSH_PROCESSCODE,B.BCSH_PROCESSDATE,B.BCSH_PROCESSBY, L.LTC_DESC from BloodComponentStockHeader B, LabTechnician L where L.LT_CODE(+)=B.BCSH_PROCESSBY and B.BCSH_BLEEDCODE=? and MH_CODE=?"
            End If
            ' The parameters must be added in this order because checkingCode's marker precedes
            ' the MH_CODE marker in both queries. A Nothing checkingCode fails at Trim and ends in
            ' the Catch, returning Nothing.
            daSelectCommand.Parameters.AddWithValue("checkingCode", checkingCode.Trim)
            ' A Nothing MHCODE is replaced with String.Empty so the second marker is still bound
            ' to a value.
            daSelectCommand.Parameters.AddWithValue("MHCODE", If(MHCODE, String.Empty))
            daSelectCommand.CommandText = strQuery
            Using objDataReader As OleDbDataReader = daSelectCommand.ExecuteReader()
                dtResult.Load(objDataReader)
            End Using

            Return dtResult
        Catch ex As System.Exception

            objAppSettings.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")

            Return Nothing
        Finally
            daSelectCommand.Dispose()
            dbConnection.Dispose()
        End Try

    End Function

#End Region

End Class
