' Data access for patient service entries on an Oracle database through OLE DB. It covers
' procedure and equipment lookups for search pickers, scheme and service rate, discount, co-pay
' and credit functions, the transactional save of a batch of service rows, and listings of rows
' already saved. Every method opens its own connection from AppSettings.GetConnectionString,
' builds SQL text in which most values are positional "?" markers added by Bind, runs it, and
' disposes the command and connection in Finally. Errors are logged through
' AppSettings.SaveTextToFile and end in a Nothing, empty or False result instead of an exception,
' so callers must test what comes back. InsertEquipServiceEntry is the only method that opens a
' transaction; it reads limits through CheckCreditLimit and then updates IPCREDITLIMIT inside that
' transaction.
#Region " Imports "

Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

#End Region

''' <summary>
''' Has no fields: every method creates its own AppSettings, command and connection, so separate
''' calls share no state and can run in any order.
''' </summary>
Public Class ServiceEntryDAL

    ''' <summary>
    ''' Adds the value as the next positional OLE DB parameter and returns the "?" marker to splice
    ''' into the SQL text. OLE DB matches parameters by position, not by name, so Bind must be
    ''' called in the same order as its markers appear; calling it inside a left-to-right string
    ''' concatenation keeps that order automatically. Nothing is sent as an empty string, and every
    ''' other value is sent as its ToString text, so numbers and dates reach the database as strings
    ''' formatted by the current culture.
    ''' </summary>
    Private Shared Function Bind(ByVal command As OleDbCommand, ByVal value As Object) As String
        command.Parameters.AddWithValue("?", If(value Is Nothing, String.Empty, value.ToString()))
        Return "?"
    End Function

#Region " Get FinyearId "

    ''' <summary>
    ''' Asks the database function GEN_SERVICE_NO for a new service number for the given financial
    ''' year and the hospital code kept in the session. A NULL from the function comes back as an
    ''' empty string, because DBNull.ToString gives an empty string; any error returns Nothing.
    ''' </summary>
    Public Function GetServiceId(ByVal finYear As String) As String

        Dim appSetting As New AppSettings

        Dim _OleDbDataAdapterSD As OleDbDataAdapter


        Dim _OleDbDataReader As OleDbDataReader


        Dim _OleDbCommandSD As New OleDbCommand

        Dim _OleDbConnection As New OleDbConnection

        Dim _DataTableSD As New DataTable

        Dim _SqlQueryString As String = ""
        Dim _serviceId As String = ""

        Try


            _OleDbConnection.ConnectionString = appSetting.GetConnectionString

            _OleDbConnection.Open()
            _OleDbCommandSD.Connection = _OleDbConnection

            ' The hospital code is read from the session entry "HoCode" on each call; a missing
            ' entry is bound as an empty string by Bind, so the function is still called.
            _SqlQueryString = "select GEN_SERVICE_NO(" & Bind(_OleDbCommandSD, finYear) & "," & Bind(_OleDbCommandSD, HttpContext.Current.Session("HoCode")) & ") from dual"

            _OleDbCommandSD.CommandText = _SqlQueryString

            _serviceId = _OleDbCommandSD.ExecuteScalar().ToString


            Return _serviceId

        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request.RawUrl, so this Catch, and the
            ' identical one in every method below, expects to run inside a web request.
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs after both the normal Return and the Return in the Catch, so the connection is
            ' released on every path.
            _OleDbCommandSD.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region


#Region "Method GetEquipProListByProDesc"

    ''' <summary>
    ''' Returns at most 49 active equipment procedures for a search picker. When a scheme code is
    ''' given, scheme detail and SCHEMEIP rows are joined to work out the insured flag; without one
    ''' the flag is the constant 'N'. Hospital and outlet filters are added only when their trimmed
    ''' codes are non-empty, and a non-empty ProcedureName keeps procedures whose description or
    ''' alias contains it. RcCode is used only in the scheme branch.
    ''' </summary>
    Public Function GetEquipProListByProDesc(Optional ByVal ProcedureName As String = "", Optional ByVal ScCode As String = "", Optional ByVal RcCode As String = "", _
                                         Optional ByVal Hoc_Code As String = "", Optional ByVal Ou_Code As String = "") As DataTable

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQueryString As String = ""
        Dim _DataTable As New DataTable
        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' ScCode alone decides which of the two query shapes is built; the two return
            ' different column sets, as noted on the second branch.
            If ScCode.Trim().Length > 0 Then
                _SqlQueryString = "  select * from (SELECT  "
                _SqlQueryString &= "  VW_PRODESCRIPTION.PD_CODE ProCode , "
                ' Both result arms of this DECODE are PDC_DESC, so ProDesc is the catalogue
                ' description whether or not the scheme has its own description.
                _SqlQueryString &= "         DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), "
                _SqlQueryString &= "                 '0', VW_PRODESCRIPTION.PDC_DESC, "
                _SqlQueryString &= "                 VW_PRODESCRIPTION.PDC_DESC) ProDesc, "
                _SqlQueryString &= "         VW_PRODESCRIPTION.PDC_ALIAS ProAlias, "
                _SqlQueryString &= "         VW_PRODESCRIPTION.PDN_RATE ProRate, "
                _SqlQueryString &= "         procategory.pc_code CategCode, "
                ' insured is 'N' when no SCHEMEIP row joined (PD_CODE is null), otherwise that
                ' row's SC_STATUS with 'Y' for null. Example: a joined row with a null status
                ' gives 'Y'.
                _SqlQueryString &= "         DECODE (NVL (SCHEMEIP.PD_CODE, 'N'), "
                _SqlQueryString &= "                 'N', 'N', "
                _SqlQueryString &= "                 NVL (SCHEMEIP.SC_STATUS, 'Y')) "
                _SqlQueryString &= "            insured, "
                _SqlQueryString &= "         NVL (PDC_HOUR, 'N') PDC_HOUR, "
                _SqlQueryString &= "         NVL (PDC_MINHOUR, 0) PDC_MINHOUR, "
                _SqlQueryString &= "         NVL (EQUIPMENT, 'N') EQUIPMENT,NVL(PDC_RATEDIT,'N') AS PDC_RATEDIT "
                _SqlQueryString &= "    FROM VW_PRODESCRIPTION, "
                _SqlQueryString &= "         procategory, "
                _SqlQueryString &= "         progroup, "
                _SqlQueryString &= "         SCHEMEDETL, "
                _SqlQueryString &= "         SCHEMEIP "
                _SqlQueryString &= "   WHERE     procategory.pc_code = progroup.pc_code "
                _SqlQueryString &= "         AND (NVL (EQUIPMENT, 'N') = 'Y') "
                _SqlQueryString &= "         AND progroup.pg_code = VW_PRODESCRIPTION.pg_code "

                ' These optional filters come before the ProcedureName filter in the text, and
                ' their Bind calls happen in the same order, which keeps the positional parameters
                ' lined up.
                If Hoc_Code.Trim.Length > 0 Then
                    _SqlQueryString = _SqlQueryString & "AND VW_PRODESCRIPTION.MH_CODE=" & Bind(_OleDbCommand, Hoc_Code.Trim) & " "
                End If
                If Ou_Code.Trim.Length > 0 Then
                    _SqlQueryString = _SqlQueryString & "AND VW_PRODESCRIPTION.OU_CODE=" & Bind(_OleDbCommand, Ou_Code.Trim) & " "
                End If

                If ProcedureName.Length > 0 Then
                    ' Only the search text is upper-cased; the columns are compared as stored.
                    ' Example: "xray" gives the pattern %XRAY%. The term is bound once per marker
                    ' because each "?" needs its own parameter.
                    _SqlQueryString = _SqlQueryString & " AND  ( DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'),'0', VW_PRODESCRIPTION.PDC_DESC,VW_PRODESCRIPTION.PDC_DESC) like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%' "
                    _SqlQueryString = _SqlQueryString & " OR  PDC_ALIAS like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%') "
                End If

                _SqlQueryString &= "         AND VW_PRODESCRIPTION.PDC_STATUS = 'Y' "
                _SqlQueryString &= "         AND SCHEMEDETl.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
                ' This SCHEMEDETL condition has no (+) marker, unlike the PD_CODE one above it, so
                ' in this branch only procedures that have a SCHEMEDETL row for ScCode are
                ' returned.
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEDETl.SC_CODE = " & Bind(_OleDbCommand, ScCode.Trim) & " "
                ' The (+) markers keep procedures that have no matching SCHEMEIP row; those then
                ' read 'N' for insured through the DECODE in the select list.
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEIP.SCC_mhCODE(+) = " & Bind(_OleDbCommand, Hoc_Code.Trim) & " "
                _SqlQueryString &= "         AND SCHEMEIP.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEIP.SC_CODE(+) = " & Bind(_OleDbCommand, ScCode.Trim) & " "
                ' Written without (+), this test is applied after the outer join: unmatched
                ' procedures have a null status, NVL makes it 'Y' and they pass, while matched
                ' rows pass only when their status is null or 'Y'.
                _SqlQueryString &= "         AND NVL (SCHEMEIP.SC_STATUS, 'Y') = 'Y' "
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEIP.RC_CODE(+) = " & Bind(_OleDbCommand, RcCode.Trim) & " "
                _SqlQueryString &= "  AND (NVL (VW_PRODESCRIPTION.PDC_RESULTENTRY, 'N') = 'N')"
                _SqlQueryString &= "ORDER BY DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), "
                _SqlQueryString &= "                 '0', VW_PRODESCRIPTION.PDC_DESC, "
                _SqlQueryString &= "                 VW_PRODESCRIPTION.PDC_DESC) ASC "
                ' ROWNUM is applied outside the ordered subquery, so rownum < 50 keeps the first
                ' 49 rows in description order rather than any 49.
                _SqlQueryString &= " )where rownum < 50 "
            Else
                ' This branch also returns MH_CODE and OU_CODE, which the scheme branch does not,
                ' so a caller cannot count on those columns when ScCode is given.
                _SqlQueryString = " SELECT * FROM(   SELECT "
                _SqlQueryString &= "VW_PRODESCRIPTION.PD_CODE ProCode,  "
                _SqlQueryString &= "VW_PRODESCRIPTION.PDC_DESC as  ProDesc,  "
                _SqlQueryString &= "VW_PRODESCRIPTION .PDC_ALIAS ProAlias,  "
                _SqlQueryString &= "VW_PRODESCRIPTION .PDN_RATE ProRate,  "
                _SqlQueryString &= "PROCATEGORY.PC_CODE CategCode,   "

                _SqlQueryString &= "'N' insured,  "
                _SqlQueryString &= "NVL(PDC_HOUR, 'N') PDC_HOUR,  "
                _SqlQueryString &= "nvl(PDC_MINHOUR,0) PDC_MINHOUR,  "
                _SqlQueryString &= "NVL(EQUIPMENT,'N') EQUIPMENT,  "
                _SqlQueryString &= "VW_PRODESCRIPTION.MH_CODE,  "
                _SqlQueryString &= "VW_PRODESCRIPTION.OU_CODE,NVL(PDC_RATEDIT,'N') AS PDC_RATEDIT  "
                _SqlQueryString &= "FROM VW_PRODESCRIPTION ,procategory,progroup "
                _SqlQueryString &= "where  VW_PRODESCRIPTION.PDC_STATUS = 'Y'   "
                _SqlQueryString &= "AND NVL(VW_PRODESCRIPTION.EQUIPMENT,'N') = 'Y'  "
                _SqlQueryString &= "AND PROGROUP.PG_CODE = VW_PRODESCRIPTION.PG_CODE  "
                _SqlQueryString &= "AND PROCATEGORY.PC_CODE = PROGROUP.PC_CODE "

                If Hoc_Code.Trim.Length > 0 Then
                    _SqlQueryString = _SqlQueryString & "AND VW_PRODESCRIPTION.MH_CODE=" & Bind(_OleDbCommand, Hoc_Code.Trim) & " "
                End If
                If Ou_Code.Trim.Length > 0 Then
                    _SqlQueryString = _SqlQueryString & "AND VW_PRODESCRIPTION.OU_CODE=" & Bind(_OleDbCommand, Ou_Code.Trim) & " "
                End If

                If ProcedureName.Length > 0 Then
                    _SqlQueryString = _SqlQueryString & " AND (VW_PRODESCRIPTION.PDC_DESC like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%'"
                    _SqlQueryString = _SqlQueryString & " OR  PDC_ALIAS like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%') "
                End If
                _SqlQueryString &= "  AND (NVL (VW_PRODESCRIPTION.PDC_RESULTENTRY, 'N') = 'N')"
                _SqlQueryString &= " ORDER BY VW_PRODESCRIPTION.PDC_DESC ASC"
                _SqlQueryString &= " )where rownum < 50 "
            End If


            ' The DataTable is filled from the reader, and the Using closes the reader before
            ' Finally disposes the connection.
            _OleDbCommand.CommandText = _SqlQueryString
            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, signals a failure; an empty table means no procedure
            ' matched.
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region "Method GetMultiProListByProDesc"

    ''' <summary>
    ''' Search picker for procedures with tax, CPT and discount columns, again capped at 49 rows.
    ''' With a scheme code it joins scheme detail, SCHEMEIP and the discount authority and category
    ''' tables; without one those columns are empty literals and insured is 'N'. sSchemeNameDisplay
    ''' "Y" shows and searches the scheme's own description when one exists. Only the branch without
    ''' a scheme code restricts the list to non-equipment procedures.
    ''' </summary>
    Public Function GetMultiProListByProDesc(Optional ByVal ProcedureName As String = "", Optional ByVal ScCode As String = "", Optional ByVal RcCode As String = "", _
                                         Optional ByVal Hoc_Code As String = "", Optional ByVal Ou_Code As String = "", Optional ByVal sSchemeNameDisplay As String = "N") As DataTable

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQueryString As String = ""
        Dim _DataTable As New DataTable
        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            If ScCode.Trim().Length > 0 Then
                _SqlQueryString = "   select * from (SELECT VW_PRODESCRIPTION.PD_CODE ProCode, "
                ' The bound flag decides the description: 'Y' takes SCHEME_DESC when present, any
                ' other value keeps PDC_DESC. Example: flag 'Y' with a null SCHEME_DESC turns into
                ' '0' through NVL, and the inner DECODE then falls back to PDC_DESC.
                _SqlQueryString = _SqlQueryString & "         decode(" & Bind(_OleDbCommand, sSchemeNameDisplay) & ",'Y',DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), '0', VW_PRODESCRIPTION.PDC_DESC, SCHEMEDETl.SCHEME_DESC),VW_PRODESCRIPTION.PDC_DESC) ProDesc, "
                _SqlQueryString = _SqlQueryString & "         VW_PRODESCRIPTION.PDC_ALIAS ProAlias, "
                _SqlQueryString = _SqlQueryString & "         VW_PRODESCRIPTION.PDN_RATE ProRate, "
                _SqlQueryString = _SqlQueryString & "         VW_PRODESCRIPTION.CPT_CODE CptCode, "
                _SqlQueryString = _SqlQueryString & "         NVL(VW_PRODESCRIPTION.PDN_TAXSPLITPER,0) TAXSPLITPER, "

                _SqlQueryString = _SqlQueryString & " TAX.TXC_DESC,"
                _SqlQueryString = _SqlQueryString & " TAX.TXN_PURPER,"
                _SqlQueryString = _SqlQueryString & " NVL(TAX.TXN_SALPER,0) TXN_SALPER,"
                _SqlQueryString = _SqlQueryString & " NVL(TAX.TXN_MRPPER,0) TXN_MRPPER,"
                _SqlQueryString = _SqlQueryString & " TAX.TX_CODE,"

                _SqlQueryString = _SqlQueryString & "         procategory.pc_code CategCode, "
                _SqlQueryString = _SqlQueryString & "         DECODE (NVL (SCHEMEIP.PD_CODE, 'N'), 'N', 'N', nvl(SCHEMEIP.SC_STATUS,'Y')) insured, "
                ' SCC_DACODE and SCC_DCCODE come from the SCHEMEIP row and are null when none
                ' joined; the discount authority and category tables below are outer-joined on
                ' them, so their descriptions are null too.
                _SqlQueryString = _SqlQueryString & " SCC_DACODE DA_Code,"
                _SqlQueryString = _SqlQueryString & " SCC_DCCODE DC_Code, "
                _SqlQueryString = _SqlQueryString & "  DISCOUNTAUTHORITY.dac_desc DisAuthority,DISCOUNTCATEGORY.DCC_DESC DisCategory,NVL(PDC_RATEDIT,'N') AS PDC_RATEDIT,procategory.PCC_DESC "
                _SqlQueryString = _SqlQueryString & "    FROM VW_PRODESCRIPTION, "
                _SqlQueryString = _SqlQueryString & "         procategory, "
                _SqlQueryString = _SqlQueryString & "         progroup, "
                _SqlQueryString = _SqlQueryString & "         SCHEMEDETL, "
                _SqlQueryString = _SqlQueryString & "         SCHEMEIP, "
                _SqlQueryString = _SqlQueryString & "         TAX, "
                _SqlQueryString = _SqlQueryString & " DISCOUNTAUTHORITY, DISCOUNTCATEGORY "
                ' TAX is outer-joined on the procedure's tax code, so procedures without one still
                ' appear, with null tax description and code and 0 for the NVL'd sale and MRP
                ' percentages.
                _SqlQueryString = _SqlQueryString & " WHERE  (TAX.TX_CODE(+)=VW_PRODESCRIPTION.PDC_TAXCODE)"
                _SqlQueryString = _SqlQueryString & "   AND     procategory.pc_code = progroup.pc_code "
                _SqlQueryString = _SqlQueryString & "         AND progroup.pg_code = VW_PRODESCRIPTION.pg_code "
                _SqlQueryString = _SqlQueryString & "         AND VW_PRODESCRIPTION.PDC_STATUS = 'Y' "
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEDETl.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEDETl.SC_CODE(+) = " & Bind(_OleDbCommand, ScCode.Trim) & " "
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEIP.SCC_mhCODE(+) = " & Bind(_OleDbCommand, Hoc_Code.Trim) & " "
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEIP.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEIP.SC_CODE(+) = " & Bind(_OleDbCommand, ScCode.Trim) & " "
                _SqlQueryString = _SqlQueryString & "         AND NVL (SCHEMEIP.SC_STATUS(+), 'Y') = 'Y' "
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEIP.RC_CODE(+) = " & Bind(_OleDbCommand, RcCode.Trim) & " "
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEIP.SCC_DACODE          = DISCOUNTAUTHORITY.DA_CODE(+) "
                _SqlQueryString = _SqlQueryString & "         AND SCHEMEIP.SCC_DCCODE          = DISCOUNTCATEGORY.DC_CODE(+) "

                If Hoc_Code.Trim.Length > 0 Then
                    _SqlQueryString = _SqlQueryString & "AND VW_PRODESCRIPTION.MH_CODE=" & Bind(_OleDbCommand, Hoc_Code.Trim) & " "
                End If
                If Ou_Code.Trim.Length > 0 Then
                    _SqlQueryString = _SqlQueryString & "AND VW_PRODESCRIPTION.OU_CODE=" & Bind(_OleDbCommand, Ou_Code.Trim) & " "
                End If

                If ProcedureName.Length > 0 Then
                    ' The search runs through the same decode as ProDesc, so with the flag at 'Y'
                    ' a term is matched against the description the user sees; it also matches the
                    ' alias or the CPT code.
                    _SqlQueryString = _SqlQueryString & " AND (decode(" & Bind(_OleDbCommand, sSchemeNameDisplay) & ",'Y',DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), '0', VW_PRODESCRIPTION.PDC_DESC, SCHEMEDETl.SCHEME_DESC),VW_PRODESCRIPTION.PDC_DESC) like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%'"
                    _SqlQueryString = _SqlQueryString & " OR VW_PRODESCRIPTION.PDC_ALIAS like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%' "
                    _SqlQueryString = _SqlQueryString & "  OR VW_PRODESCRIPTION.CPT_CODE like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%') "
                End If

                _SqlQueryString = _SqlQueryString & "         AND (NVL (VW_PRODESCRIPTION.PDC_RESULTENTRY, 'N') = 'N') "
                ' INSTR gives where the search term starts in description followed by alias, and
                ' smaller positions sort first. Example: for "SCAN", "SCAN HEAD" gives 1 and "CT
                ' SCAN" gives 4, so "SCAN HEAD" is listed first. A row matched only through its
                ' CPT code gives 0 and sorts ahead of every positional match.
                _SqlQueryString = _SqlQueryString & " ORDER BY instr(decode(" & Bind(_OleDbCommand, sSchemeNameDisplay) & ",'Y',DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), '0',"
                _SqlQueryString = _SqlQueryString & " VW_PRODESCRIPTION.PDC_DESC, SCHEMEDETl.SCHEME_DESC),VW_PRODESCRIPTION.PDC_DESC) || VW_PRODESCRIPTION.PDC_ALIAS ," & Bind(_OleDbCommand, ProcedureName.ToUpper) & ") ASC "
                _SqlQueryString = _SqlQueryString & " )where rownum < 50 "

            Else

                ' Without a scheme the same column names are returned in a different order, with
                ' empty literals for the discount columns, so callers that read columns by name
                ' handle both branches alike.
                _SqlQueryString = " SELECT * FROM(   SELECT "
                _SqlQueryString = _SqlQueryString & " VW_PRODESCRIPTION.PD_CODE ProCode,"
                _SqlQueryString = _SqlQueryString & " VW_PRODESCRIPTION.PDC_DESC ProDesc,"
                _SqlQueryString = _SqlQueryString & " VW_PRODESCRIPTION.PDC_ALIAS ProAlias,"
                _SqlQueryString = _SqlQueryString & " VW_PRODESCRIPTION.PDN_RATE ProRate,"
                _SqlQueryString = _SqlQueryString & " VW_PRODESCRIPTION.CPT_CODE CptCode,"
                _SqlQueryString = _SqlQueryString & " NVL(VW_PRODESCRIPTION.PDN_TAXSPLITPER,0) TAXSPLITPER, "
                _SqlQueryString = _SqlQueryString & " PROCATEGORY.PC_CODE CategCode, "
                _SqlQueryString = _SqlQueryString & " 'N' insured,"

                _SqlQueryString = _SqlQueryString & " '' DA_Code,"
                _SqlQueryString = _SqlQueryString & " '' DC_Code, "

                _SqlQueryString = _SqlQueryString & " TAX.TX_CODE,"
                _SqlQueryString = _SqlQueryString & " TAX.TXC_DESC,"
                _SqlQueryString = _SqlQueryString & " TAX.TXN_PURPER,"
                _SqlQueryString = _SqlQueryString & "   NVL(TAX.TXN_SALPER,0) TXN_SALPER,"
                _SqlQueryString = _SqlQueryString & " NVL(TAX.TXN_MRPPER,0) TXN_MRPPER,"

                _SqlQueryString = _SqlQueryString & "  '' DisAuthority,"
                _SqlQueryString = _SqlQueryString & "'' DisCategory,NVL(PDC_RATEDIT,'N') AS PDC_RATEDIT,procategory.PCC_DESC "
                _SqlQueryString = _SqlQueryString & " FROM TAX,VW_PRODESCRIPTION ,procategory,progroup"
                _SqlQueryString = _SqlQueryString & " WHERE  (TAX.TX_CODE(+)=VW_PRODESCRIPTION.PDC_TAXCODE)"
                _SqlQueryString = _SqlQueryString & " AND VW_PRODESCRIPTION.PDC_STATUS             = 'Y'"
                _SqlQueryString = _SqlQueryString & " AND PROGROUP.PG_CODE = VW_PRODESCRIPTION.PG_CODE"
                _SqlQueryString = _SqlQueryString & " AND PROCATEGORY.PC_CODE = PROGROUP.PC_CODE"
                ' Equipment procedures are left out here; GetEquipProListByProDesc serves them.
                _SqlQueryString = _SqlQueryString & " AND NVL(VW_PRODESCRIPTION.EQUIPMENT,'N') = 'N' "
                _SqlQueryString = _SqlQueryString & " AND (NVL(VW_PRODESCRIPTION.PDC_RESULTENTRY,'N')='N' ) "
                If Hoc_Code.Trim.Length > 0 Then
                    _SqlQueryString = _SqlQueryString & "AND VW_PRODESCRIPTION.MH_CODE=" & Bind(_OleDbCommand, Hoc_Code.Trim) & " "
                End If
                If Ou_Code.Trim.Length > 0 Then
                    _SqlQueryString = _SqlQueryString & "AND VW_PRODESCRIPTION.OU_CODE=" & Bind(_OleDbCommand, Ou_Code.Trim) & " "
                End If
                If ProcedureName.Length > 0 Then
                    _SqlQueryString = _SqlQueryString & " AND ( VW_PRODESCRIPTION.PDC_DESC like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%'"
                    _SqlQueryString = _SqlQueryString & "  OR VW_PRODESCRIPTION.PDC_ALIAS like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%'"
                    _SqlQueryString = _SqlQueryString & "  OR VW_PRODESCRIPTION.CPT_CODE like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%') "
                End If
                ' Same INSTR ordering as the scheme branch but over the catalogue description
                ' only.
                _SqlQueryString = _SqlQueryString & " ORDER BY instr(VW_PRODESCRIPTION.PDC_DESC || VW_PRODESCRIPTION.PDC_ALIAS," & Bind(_OleDbCommand, ProcedureName.ToUpper) & ") ASC "
                _SqlQueryString = _SqlQueryString & " )where rownum < 50 "
            End If

            _OleDbCommand.CommandText = _SqlQueryString
            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region "Method GetMultiProListByProDescPK"

    ''' <summary>
    ''' Lists procedures booked under an inpatient package: rows of TRNS_PKSERVICE for the IP number
    ''' and package code with PKC_IPOP 'I', joined to the active catalogue. Both the catalogue rate
    ''' (ProRate) and the package rate (ProPkRate) are returned. Equip "Y" adds the hourly,
    ''' equipment, hospital and outlet columns and keeps only equipment procedures; any other value
    ''' keeps only non-equipment ones. The result is capped at 49 rows in description order.
    ''' </summary>
    Public Function GetMultiProListByProDescPK(ByVal IPNO As String, ByVal PkCode As String, Optional ByVal ProcedureName As String = "", _
                                         Optional ByVal Hoc_Code As String = "", Optional ByVal Ou_Code As String = "", Optional ByVal Equip As String = "") As DataTable

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQueryString As String = ""
        Dim _DataTable As New DataTable
        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _SqlQueryString = " SELECT * FROM( SELECT "
            _SqlQueryString = _SqlQueryString & " PK.PD_CODE ProCode,"
            _SqlQueryString = _SqlQueryString & " VW_PRODESCRIPTION.PDC_DESC ProDesc,"
            _SqlQueryString = _SqlQueryString & " VW_PRODESCRIPTION.PDC_ALIAS ProAlias,"
            _SqlQueryString = _SqlQueryString & " VW_PRODESCRIPTION.PDN_RATE ProRate,"
            _SqlQueryString = _SqlQueryString & " PK.PKN_RATE ProPkRate,"

            _SqlQueryString = _SqlQueryString & " PROCATEGORY.PC_CODE CategCode,"
            ' Each optional column ends with a comma, so this block must stay directly before the
            ' fixed insured column that closes the select list.
            If Equip = "Y" Then
                _SqlQueryString = _SqlQueryString & "   NVL(PDC_HOUR, 'N') PDC_HOUR,"
                _SqlQueryString = _SqlQueryString & "NVL(PDC_MINHOUR,0) PDC_MINHOUR,"
                _SqlQueryString = _SqlQueryString & "NVL(EQUIPMENT,'N') EQUIPMENT,"
                _SqlQueryString = _SqlQueryString & "VW_PRODESCRIPTION.MH_CODE,"
                _SqlQueryString = _SqlQueryString & "VW_PRODESCRIPTION.OU_CODE,"
            End If

            _SqlQueryString = _SqlQueryString & " 'N' insured,NVL(PDC_RATEDIT,'N') AS PDC_RATEDIT,procategory.PCC_DESC "
            _SqlQueryString = _SqlQueryString & " FROM TRNS_PKSERVICE PK,VW_PRODESCRIPTION, procategory,progroup"
            _SqlQueryString = _SqlQueryString & " WHERE "
            _SqlQueryString = _SqlQueryString & " PROGROUP.PG_CODE                         = VW_PRODESCRIPTION.PG_CODE"
            _SqlQueryString = _SqlQueryString & " AND PROCATEGORY.PC_CODE                      = PROGROUP.PC_CODE"
            _SqlQueryString = _SqlQueryString & " AND VW_PRODESCRIPTION.PDC_STATUS             = 'Y'"
            If Equip = "Y" Then
                _SqlQueryString = _SqlQueryString & " AND NVL(VW_PRODESCRIPTION.EQUIPMENT,'N')     = 'Y'"
            Else
                _SqlQueryString = _SqlQueryString & " AND NVL(VW_PRODESCRIPTION.EQUIPMENT,'N')     = 'N'"
            End If

            _SqlQueryString = _SqlQueryString & " AND (NVL(VW_PRODESCRIPTION.PDC_RESULTENTRY,'N')='N')"
            If Hoc_Code.Trim.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND VW_PRODESCRIPTION.MH_CODE           =" & Bind(_OleDbCommand, Hoc_Code.Trim) & " "
            End If
            If Ou_Code.Trim.Length > 0 Then
                _SqlQueryString = _SqlQueryString & "AND VW_PRODESCRIPTION.OU_CODE=" & Bind(_OleDbCommand, Ou_Code.Trim) & " "
            End If

            If ProcedureName.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND (VW_PRODESCRIPTION.PDC_DESC like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%'"
                _SqlQueryString = _SqlQueryString & "  OR VW_PRODESCRIPTION.PDC_ALIAS like '%' || " & Bind(_OleDbCommand, ProcedureName.ToUpper) & " || '%') "
            End If
            _SqlQueryString = _SqlQueryString & " AND PK.PD_CODE=VW_PRODESCRIPTION.PD_CODE"
            ' IPNO and PkCode are bound untrimmed, unlike the hospital and outlet codes above.
            _SqlQueryString = _SqlQueryString & " AND PK_OPUKSLNOORIPNO=" & Bind(_OleDbCommand, IPNO)
            _SqlQueryString = _SqlQueryString & " AND PK_CODE          =" & Bind(_OleDbCommand, PkCode)
            _SqlQueryString = _SqlQueryString & " AND PKC_IPOP       ='I'"
            _SqlQueryString = _SqlQueryString & " ORDER BY VW_PRODESCRIPTION.PDC_DESC ASC "
            _SqlQueryString = _SqlQueryString & " )where rownum < 50 "

            _OleDbCommand.CommandText = _SqlQueryString
            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region "Get Discount Authority List"

    ''' <summary>
    ''' Active discount authorities sorted by description. A non-empty SqlQueryString is not a
    ''' search term: it is appended verbatim after AND as extra SQL and nothing in it is bound, so
    ''' it must be a complete predicate in the database's SQL dialect.
    ''' </summary>
    Public Function GetDiscountAuthlist(Optional ByVal SqlQueryString As String = "") As DataTable

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQueryString As String = ""
        Dim _DataTable As New DataTable

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            _SqlQueryString = "SELECT"
            _SqlQueryString &= " DISCOUNTAUTHORITY.DA_CODE AuthCode,"
            _SqlQueryString &= " DISCOUNTAUTHORITY.DAC_DESC AuthDesc,"
            _SqlQueryString &= " DISCOUNTAUTHORITY.DAC_ALIAS  AuthAlias"
            _SqlQueryString &= " FROM DISCOUNTAUTHORITY"

            _SqlQueryString &= " WHERE  DISCOUNTAUTHORITY.DAC_STATUS = 'Y'"
            If SqlQueryString.Length > 0 Then

                _SqlQueryString &= "AND " & SqlQueryString
            End If

            _SqlQueryString &= " ORDER BY DISCOUNTAUTHORITY.DAC_DESC ASC "

            _OleDbCommand.CommandText = _SqlQueryString

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region "Method GetDiscountCategList"

    ''' <summary>
    ''' Active discount categories, with code, description and alias aliased AuthCode, AuthDesc and
    ''' AuthAlias exactly as in GetDiscountAuthlist, so code written for the authority table reads
    ''' this one unchanged. As there, SqlQueryString is raw SQL appended after AND.
    ''' </summary>
    Public Function GetDiscountCategList(Optional ByVal SqlQueryString As String = "") As DataTable

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQueryString As String = ""
        Dim _DataTable As New DataTable
        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            _SqlQueryString = "SELECT"
            _SqlQueryString &= " DC_CODE AuthCode,"
            _SqlQueryString &= " DCC_DESC AuthDesc,"
            _SqlQueryString &= " DCC_ALIAS  AuthAlias"
            _SqlQueryString &= " FROM DISCOUNTCATEGORY"

            _SqlQueryString &= " WHERE  DISCOUNTCATEGORY.DCC_STATUS = 'Y'"

            If SqlQueryString.Length > 0 Then
                _SqlQueryString &= "AND " & SqlQueryString
            End If

            _SqlQueryString &= " ORDER BY DCC_DESC ASC "

            _OleDbCommand.CommandText = _SqlQueryString


            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region "Get ProcSchemeRate"

    ''' <summary>
    ''' Asks GET_SCHEMERATE for a procedure's rate under a scheme, bill type and rcCode, optionally
    ''' per hospital code. NVL turns a NULL into 0, and the Object from ExecuteScalar is converted
    ''' to String on return, so callers receive text such as "0" and parse it themselves. An error
    ''' returns Nothing.
    ''' </summary>
    Public Function getProcSchemeRate(ByVal scCode As String, ByVal billType As String, ByVal rcCode As String, ByVal proCode As String, Optional ByVal MhCode As String = "") As String

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim appSetting As New AppSettings

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' The five markers are bound in the function's argument order: scheme, bill type,
            ' rcCode, procedure, hospital code.
            Dim _sqlQuery As String = "select nvl(GET_SCHEMERATE(" & Bind(_OleDbCommand, scCode) & " ," & Bind(_OleDbCommand, billType) & "," & Bind(_OleDbCommand, rcCode) & "," & Bind(_OleDbCommand, proCode) & "," & Bind(_OleDbCommand, MhCode) & "),0) from dual"

            _OleDbCommand.CommandText = _sqlQuery

            Return _OleDbCommand.ExecuteScalar


        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try

    End Function

#End Region

#Region "Get ProcSchemeDiscount"

    ''' <summary>
    ''' Same call pattern as getProcSchemeRate but through GET_SCHEMEDISCOUNT; a NULL discount comes
    ''' back as "0" and an error as Nothing.
    ''' </summary>
    Public Function getProcSchemeDiscount(ByVal scCode As String, ByVal billType As String, ByVal rcCode As String, ByVal proCode As String, Optional ByVal MhCode As String = "") As String

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim appSetting As New AppSettings

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            Dim _sqlQuery As String = "select nvl(GET_SCHEMEDISCOUNT(" & Bind(_OleDbCommand, scCode) & " ," & Bind(_OleDbCommand, billType) & "," & Bind(_OleDbCommand, rcCode) & "," & Bind(_OleDbCommand, proCode) & "," & Bind(_OleDbCommand, MhCode) & "),0) from dual"

            _OleDbCommand.CommandText = _sqlQuery

            Return _OleDbCommand.ExecuteScalar


        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try

    End Function

#End Region


#Region "GetProcServiceRate"

    ''' <summary>
    ''' Asks FIND_SERVICE_RATE for the standard rate of a procedure for an rcCode and hospital code,
    ''' with NVL turning NULL into 0; the arguments are bound in the order procedure, rcCode,
    ''' hospital.
    ''' </summary>
    Public Function getProcServiceRate(ByVal proCode As String, ByVal rcCode As String, ByVal mhCode As String) As String

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim appSetting As New AppSettings

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            Dim _sqlQuery As String = "select nvl(FIND_SERVICE_RATE(" & Bind(_OleDbCommand, proCode) & "," & Bind(_OleDbCommand, rcCode) & "," & Bind(_OleDbCommand, mhCode) & "),0) from dual"

            _OleDbCommand.CommandText = _sqlQuery

            Return _OleDbCommand.ExecuteScalar


        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try

    End Function

#End Region

#Region "GetProcServiceDiscount"

    ''' <summary>
    ''' Reads the stored discount amount for a procedure and rcCode directly from prdescdetl instead
    ''' of through a database function. When no row matches, ExecuteScalar returns Nothing and so
    ''' does this method; an error instead returns an empty string, unlike the sibling rate and
    ''' discount methods, which return Nothing.
    ''' </summary>
    Public Function getProcServiceDiscount(Optional ByVal ProcCode As String = "", Optional ByVal RcCode As String = "") As String

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim appSetting As New AppSettings

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' The rc_code marker comes first in the text, so RcCode is bound before ProcCode even
            ' though the parameters are declared the other way round.
            Dim _sqlQuery As String = "select nvl ( PDN_DISCAMOUNT , 0 ) from prdescdetl where rc_code =" & Bind(_OleDbCommand, RcCode) & " and pd_code =" & Bind(_OleDbCommand, ProcCode) & " "

            _OleDbCommand.CommandText = _sqlQuery

            Return _OleDbCommand.ExecuteScalar


        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""

        Finally

            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try

    End Function

#End Region

#Region "Insert Equip Service Entry"

    ''' <summary>
    ''' Saves a batch of service rows in one transaction and keeps the patient's credit usage in
    ''' step. Each DTO's ServiceCancel picks the action: insert a new row, update an existing one,
    ''' or mark one cancelled. The net scheme amount added or removed by each action is summed into
    ''' _PrevValue and, after the loop, added to IPCREDITLIMIT.CREDIT_GIVEN when a limit is set.
    ''' Returns "True" after commit or Nothing after rollback; the DTOs passed in are changed, since
    ''' new serials and ServiceCancel are written back.
    ''' </summary>
    Public Function InsertEquipServiceEntry(ByVal _ServiceEntryDtoList As List(Of ServiceEntryDto), Optional ByVal crdLmtPntNo As String = "") As String


        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim appSetting As New AppSettings
        Dim settingDAL As New SettingsDAL
        Dim _OleDbTransaction As OleDbTransaction
        Dim _OutletCode As String = ""

        Dim _serviceCancel As String = ""
        Dim Success As String
        Dim _Slno As String = ""
        Dim IpNo As String
        Dim _NewValue As Double = 0
        Dim _EditNewValue As Double = 0
        Dim _OldValue As Double = 0
        ' Running change to the patient's credit for the whole batch: inserts add their scheme
        ' net, edits add the difference between new and stored net, cancels subtract.
        Dim _PrevValue As Double = 0
        Dim _PrevValue1 As Double = 0
        Dim Datatab As New DataTable
        Dim Decimals As Integer

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The single command is tied to the transaction once; every statement below, lookups
            ' included, reuses this command and so runs inside the transaction.
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction

            Dim _servId As String = ""
            Dim _finYearId As String = ""

            ' One service number is drawn per batch from the first DTO's hospital code and written
            ' into SVC_NO of every row inserted. With an empty list nothing is drawn, the loop
            ' does nothing, and the empty transaction still commits with "True".
            If (_ServiceEntryDtoList.Count > 0) Then

                ' The financial year comes from today's date; each row's own Service_FinYear is
                ' what is stored in SVC_FINYEAR.
                _finYearId = settingDAL.GetFinancialYear(Date.Now.Date)

                ' No Parameters.Clear is needed before this first statement because the command is
                ' new; inside the loop every statement clears first because the command is reused.
                Dim _getFinyearIdSql = "select GEN_SERVICE_NO(" & Bind(_OleDbCommand, _finYearId) & "," & Bind(_OleDbCommand, _ServiceEntryDtoList.Item(0).MultiHospitalCode) & ") from dual"

                _OleDbCommand.CommandText = _getFinyearIdSql
                _servId = _OleDbCommand.ExecuteScalar.ToString

            End If

            For Each _ServiceEntryDto As ServiceEntryDto In _ServiceEntryDtoList

                Dim _sqlQueryString As String = ""

                _serviceCancel = _ServiceEntryDto.ServiceCancel

                ' And binds tighter than Or, so this reads "I" Or ("A" And ServiceSlno = "NIL"):
                ' an "I" row is always inserted, while an "A" row is inserted only while it has no
                ' serial yet.
                If _serviceCancel = "I" Or _serviceCancel = "A" And _ServiceEntryDto.ServiceSlno = "NIL" Then

                    ' The caller's DTO is changed here and keeps the cleared ServiceCancel after
                    ' return; the insert itself writes NULL into SVC_CANCEL.
                    _ServiceEntryDto.ServiceCancel = ""

                    _OleDbCommand.Parameters.Clear()
                    ' GEN_SERVICE_SLNO gets the year from the database clock and the row's
                    ' hospital code; the serial is stored on the DTO before the insert binds it as
                    ' SV_SLNO.
                    _sqlQueryString = "select GEN_SERVICE_SLNO(to_char(sysdate, 'YYYY')," & Bind(_OleDbCommand, _ServiceEntryDto.MultiHospitalCode) & ") from dual"

                    _OleDbCommand.CommandText = _sqlQueryString

                    _ServiceEntryDto.ServiceSlno = CStr(_OleDbCommand.ExecuteScalar())

                    ' _Slno keeps the IP number of the last row handled by any branch, and the
                    ' credit update after the loop uses only that value, so the credit of any
                    ' other patient in the same batch is not adjusted.
                    _Slno = _ServiceEntryDto.IP_No
                    Dim _sqlQue As String = ""
                    _OleDbCommand.Parameters.Clear()
                    ' Looks for an uncancelled Disbillmast row for the patient; if one exists it
                    ' is stamped with the session "UserCode" and Dmc_Detmodified 'Y' before the
                    ' new service row is inserted.
                    _sqlQueryString = "Select Dmc_Slno From Disbillmast "
                    _sqlQueryString &= "Where Ip_No = " & Bind(_OleDbCommand, _Slno) & " And Nvl(Dmc_Cancel,'N') = 'N' "
                    _OleDbCommand.CommandText = _sqlQueryString

                    ' Concatenating with "" turns a Nothing or DBNull scalar into an empty string,
                    ' so when no row is found the update is skipped.
                    _sqlQue = _OleDbCommand.ExecuteScalar & ""
                    If _sqlQue <> "" Then
                        _OleDbCommand.Parameters.Clear()
                        _sqlQueryString = "Update Disbillmast Set Dmc_Edituscode = " & Bind(_OleDbCommand, HttpContext.Current.Session("UserCode")) & ",Dmc_Detmodified = 'Y' Where Dmc_Slno = " & Bind(_OleDbCommand, _sqlQue)
                        _OleDbCommand.CommandText = _sqlQueryString
                        _OleDbCommand.ExecuteNonQuery()
                    End If

                    ' The column list and the VALUES list below must stay in the same order;
                    ' values are a mix of bound markers, NULL literals and to_date literals, so
                    ' adding a column means adding its value at the same position.
                    _OleDbCommand.Parameters.Clear()
                    _sqlQueryString = "INSERT INTO PATSERVICE "
                    _sqlQueryString &= "( PD_CODE, PD_USED_FROM, PD_USED_TO,"
                    _sqlQueryString &= " PDC_HOUR, PDC_MINHOUR, DO_CODE, SVN_QTY, "
                    _sqlQueryString &= " SVN_RATE, SVN_DISPER, SVN_DISAMT, DA_CODE, "
                    _sqlQueryString &= " SVD_DATE, US_CODE, SV_SLNO, "
                    _sqlQueryString &= " SVC_CANCEL, BD_CODE, RC_CODE, "
                    _sqlQueryString &= "IP_NO, OU_CODE, SVC_NO, SVD_EDDATE, "
                    _sqlQueryString &= " SVC_FINYEAR, EQUIPMENT, RPC_SCHEME, "
                    _sqlQueryString &= " IP_COPAYMENTPER, IP_COPAYMENT, INS_SLNO,SVC_MHCODE,EQ_CODE,SVC_PACKAGE,SVC_PKCODE ) "
                    _sqlQueryString &= " VALUES ( "

                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.ProcedureCode) & ","
                    ' Dates are written into the SQL as literals, not bound: formatted with the
                    ' invariant culture as 12-hour time with an AM/PM designator and read back by
                    ' to_date with the matching mask. Example: 14:07:09 is written as 02:7:09 PM,
                    ' with the minute unpadded because the format uses "m".
                    _sqlQueryString &= "to_date('" & _ServiceEntryDto.ProcedureUsedFromDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    _sqlQueryString &= "to_date('" & _ServiceEntryDto.ProcedureUsedToDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.ProcedureHour) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.ProcedureMinimumHour) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.DoctorCode) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.ServiceQty) & ","
                    ' Amounts are formatted with "#.00" before binding, giving two decimals; the #
                    ' drops a zero integer part. Example: 0.5 is sent as ".50" and 0 as ".00".
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.ServiceRate.ToString("#.00")) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.ServiceDiscPersnt.ToString("#.00")) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.ServiceDiscAmt.ToString("#.00")) & ","

                    ' An empty DA_Code inserts NULL; each arm carries its own trailing comma,
                    ' which keeps the value list aligned whichever arm runs.
                    If _ServiceEntryDto.DA_Code = "" Then
                        _sqlQueryString &= " NULL,"
                    Else
                        _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.DA_Code) & ", "
                    End If
                    _sqlQueryString &= "to_date('" & _ServiceEntryDto.ServiceDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.US_Code) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.ServiceSlno) & ", "
                    _sqlQueryString &= "NULL, "
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.BD_Code) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.RC_Code) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.IP_No) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.OU_Code) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _servId.Trim) & ","
                    _sqlQueryString &= "to_date('" & _ServiceEntryDto.Service_EdtDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.Service_FinYear) & ","
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.Service_Equip) & ", "
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.RPC_Scheme) & ", "
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.IP_CoPayPercnt.ToString("#.00")) & ", "
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.IP_coPayamt.ToString("#.00")) & ", "
                    ' Both arms also emit the hospital and equipment codes, so each must bind
                    ' those two values in the same order after the INS_SLNO value.
                    If _ServiceEntryDto.INS_Slno = "" Then
                        _sqlQueryString &= "NULL," & Bind(_OleDbCommand, _ServiceEntryDto.MultiHospitalCode) & "," & Bind(_OleDbCommand, _ServiceEntryDto.EquipCode) & ","
                    Else
                        _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.INS_Slno) & "," & Bind(_OleDbCommand, _ServiceEntryDto.MultiHospitalCode) & "," & Bind(_OleDbCommand, _ServiceEntryDto.EquipCode) & ","
                    End If
                    _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.svc_package) & ","
                    If Not _ServiceEntryDto.svc_pkcode = "" Then
                        _sqlQueryString &= Bind(_OleDbCommand, _ServiceEntryDto.svc_pkcode) & ")"
                    Else
                        _sqlQueryString &= "'')"
                    End If

                    ' Only rows on a scheme (RPC_Scheme "Y") count toward credit, with their net
                    ' as quantity times rate minus concession. Example: qty 2, rate 150 and
                    ' concession 20 add 280 to _PrevValue.
                    _NewValue = 0

                    If Not IsNothing(_ServiceEntryDto.RPC_Scheme) Then

                        ' IsDBNull maps a DBNull in the property to "N"; a Nothing value skips the
                        ' whole block, leaving the net at 0.
                        Dim _RpcSchemeFlag As String = If(IsDBNull(_ServiceEntryDto.RPC_Scheme), "N", _ServiceEntryDto.RPC_Scheme)

                        If _RpcSchemeFlag = "Y" Then

                            ' The credit amount subtracts ServiceConcession, while SVN_DISAMT
                            ' stores ServiceDiscAmt; the two are separate DTO fields and may
                            ' differ.
                            _NewValue = _ServiceEntryDto.ServiceQty * _ServiceEntryDto.ServiceRate - _ServiceEntryDto.ServiceConcession

                        End If

                    End If

                    _PrevValue += _NewValue

                ElseIf _serviceCancel = "A" And Not (_ServiceEntryDto.ServiceSlno = "NIL") Then

                    ' Edit path: the row's stored net is read first, counted only if the row is
                    ' active and on a scheme, so that the credit change becomes the difference
                    ' between the old and the new net.
                    _Slno = _ServiceEntryDto.IP_No

                    _OleDbCommand.Parameters.Clear()
                    _sqlQueryString = "SELECT ((SVN_QTY*SVN_RATE)-NVL(SVN_DISAMT,0)) NETAMOUNT FROM PATSERVICE WHERE SV_SLNO = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceSlno) & " AND NVL(SVC_CANCEL,'N') = 'N' AND NVL(PATSERVICE.RPC_SCHEME,'N')='Y' "
                    _OleDbCommand.CommandText = _sqlQueryString

                    Dim _NewValue1 As String = _OleDbCommand.ExecuteScalar

                    _PrevValue1 = _NewValue1
                    '-----Start------
                    Dim _sqlQue As String = ""


                    Dim DatatabForEdit As New DataTable
                    Dim NetAmount As String = ""
                    Dim Discount As String = ""
                    Dim BillSlno As String = ""
                    _OleDbCommand.Parameters.Clear()
                    ' A second read of the same row, this time without the cancel and scheme
                    ' filters, fetches its stored discount, its net and the Dmc_Slno of any bill
                    ' it belongs to.
                    _sqlQueryString = "Select Nvl(Svn_Disamt,'0') Svn_Disamt,((Nvl(Svn_Qty,0)*Nvl(Svn_Rate,0))-Nvl(Svn_Disamt,0)) Netamount,Dmc_Slno From Patservice "
                    _sqlQueryString &= "Where Sv_Slno = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceSlno) & " "
                    _OleDbCommand.CommandText = _sqlQueryString
                    Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                        DatatabForEdit.Load(_OleDbDataReader)
                    End Using

                    ' With no row found, all three values stay empty and the bill check below is
                    ' skipped.
                    If DatatabForEdit.Rows.Count > 0 Then
                        BillSlno = DatatabForEdit.Rows(0)("Dmc_Slno").ToString
                        Discount = DatatabForEdit.Rows(0)("Svn_Disamt").ToString
                        NetAmount = DatatabForEdit.Rows(0)("Netamount").ToString
                    End If


                    If (BillSlno <> "") Then
                        ' The bill is flagged only when the edit changes money: a different
                        ' concession, or a stored net that no longer equals qty × rate −
                        ' concession. Example: stored discount 20 and net 280, edited to qty 3 at
                        ' 150 with concession 20, gives 430 ≠ 280, so the bill is flagged. Val
                        ' turns empty or non-numeric text into 0.
                        If (Not (Val(_ServiceEntryDto.ServiceConcession) = Val(Discount))) Or (Not (Val(NetAmount) = Val(_ServiceEntryDto.ServiceQty) * Val(_ServiceEntryDto.ServiceRate) - Val(_ServiceEntryDto.ServiceConcession))) Then

                            _OleDbCommand.Parameters.Clear()
                            _sqlQueryString = "Update Disbillmast Set Dmc_Edituscode = " & Bind(_OleDbCommand, HttpContext.Current.Session("UserCode")) & ",Dmc_Detmodified = 'Y' Where Dmc_Slno = " & Bind(_OleDbCommand, BillSlno)
                            _OleDbCommand.CommandText = _sqlQueryString
                            _OleDbCommand.ExecuteNonQuery()
                        End If
                    End If
                    '-----End------
                    _OleDbCommand.Parameters.Clear()
                    ' The update rewrites quantity, times, rate, doctor, discount, rcCode, scheme
                    ' flag, IP, outlet, service number, edit date, year, co-pay amount and package
                    ' fields. PD_CODE, SVD_DATE, US_CODE, BD_CODE, DA_CODE, equipment, co-pay
                    ' percentage and insurance serial keep their stored values.
                    _sqlQueryString = "UPDATE PATSERVICE SET "

                    _sqlQueryString &= " SVN_QTY = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceQty) & ", "
                    _sqlQueryString &= "PD_USED_FROM=to_date('" & _ServiceEntryDto.ProcedureUsedFromDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    _sqlQueryString &= "PD_USED_TO=to_date('" & _ServiceEntryDto.ProcedureUsedToDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    ' Unlike the insert, amounts here are bound without "#.00" formatting, so they
                    ' reach the database as the number's plain ToString text.
                    _sqlQueryString &= " SVN_RATE = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceRate) & ", "
                    _sqlQueryString &= " DO_CODE = " & Bind(_OleDbCommand, _ServiceEntryDto.DoctorCode) & ", "
                    _sqlQueryString &= " SVN_DISPER = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceDiscPersnt) & ", "
                    _sqlQueryString &= " SVN_DISAMT = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceDiscAmt) & ", "
                    _sqlQueryString &= " RC_CODE = " & Bind(_OleDbCommand, _ServiceEntryDto.RC_Code) & ", "
                    _sqlQueryString &= " RPC_SCHEME = " & Bind(_OleDbCommand, _ServiceEntryDto.RPC_Scheme) & ","
                    _sqlQueryString &= " IP_NO = " & Bind(_OleDbCommand, _ServiceEntryDto.IP_No) & ", "
                    _sqlQueryString &= " OU_CODE = " & Bind(_OleDbCommand, _ServiceEntryDto.OU_Code) & ", "
                    ' SVC_NO comes from the DTO, not from the batch number drawn before the loop,
                    ' so an edited row keeps the service number the caller supplies.
                    _sqlQueryString &= " SVC_NO = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceNo.Trim) & ", "
                    _sqlQueryString &= " SVD_EDDATE = to_date('" & _ServiceEntryDto.Service_EdtDate.ToString("dd/MM/yyyy hh:m:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    _sqlQueryString &= " SVC_FINYEAR = " & Bind(_OleDbCommand, _ServiceEntryDto.Service_FinYear) & ", "
                    _sqlQueryString &= " IP_COPAYMENT = " & Bind(_OleDbCommand, _ServiceEntryDto.IP_coPayamt) & ", "
                    _sqlQueryString &= " SVC_PACKAGE = " & Bind(_OleDbCommand, _ServiceEntryDto.svc_package) & ", "

                    If _ServiceEntryDto.svc_pkcode <> "" Then
                        _sqlQueryString &= " SVC_PKCODE = " & Bind(_OleDbCommand, _ServiceEntryDto.svc_pkcode) & " "
                    Else
                        _sqlQueryString &= " SVC_PKCODE = ''"
                    End If
                    ' The WHERE marker is the last one in the text, so the serial must also be the
                    ' last Bind call for this statement.
                    _sqlQueryString &= " WHERE SV_SLNO = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceSlno)

                    _EditNewValue = 0

                    If Not IsNothing(_ServiceEntryDto.RPC_Scheme) Then

                        Dim _RpcSchemeFlag As String = If(IsDBNull(_ServiceEntryDto.RPC_Scheme), "N", _ServiceEntryDto.RPC_Scheme)

                        If _RpcSchemeFlag = "Y" Then

                            _EditNewValue = _ServiceEntryDto.ServiceQty * _ServiceEntryDto.ServiceRate - _ServiceEntryDto.ServiceConcession

                        End If

                    End If

                    ' The stored net is taken out and the new one put in. Example: stored 280, new
                    ' 3 × 150 − 20 = 430, so _PrevValue grows by 150.
                    _PrevValue += (_PrevValue1 * -1) + _EditNewValue

                ElseIf _serviceCancel = "C" And Not (_ServiceEntryDto.ServiceSlno = "NIL") Then

                    ' Cancelling only sets the flag; the row and its amounts stay in PATSERVICE.
                    _OleDbCommand.Parameters.Clear()
                    _sqlQueryString = "UPDATE PATSERVICE SET SVC_CANCEL = 'C' " & _
                                      "WHERE SV_SLNO = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceSlno) & " "

                    _Slno = _ServiceEntryDto.IP_No

                    ' The subtracted net is computed from the DTO's quantity, rate and concession,
                    ' not read from the stored row.
                    _OldValue = 0

                    If Not IsNothing(_ServiceEntryDto.RPC_Scheme) Then

                        Dim _RpcSchemeFlag As String = If(IsDBNull(_ServiceEntryDto.RPC_Scheme), "N", _ServiceEntryDto.RPC_Scheme)

                        If _RpcSchemeFlag = "Y" Then

                            _OldValue += _ServiceEntryDto.ServiceQty * _ServiceEntryDto.ServiceRate - _ServiceEntryDto.ServiceConcession

                        End If

                    End If

                    ' Example: cancelling a scheme row of qty 2 at 150 with concession 20 lowers
                    ' _PrevValue by 280.
                    _PrevValue += (_OldValue * -1)


                End If

                ' Runs the statement the branch built last; a row whose ServiceCancel matches no
                ' branch leaves the text empty, and nothing is run for it.
                If _sqlQueryString.Length > 0 Then
                    _OleDbCommand.CommandText = _sqlQueryString
                    _OleDbCommand.ExecuteNonQuery()
                End If

            Next


            ' Skipped when no row reached any branch, since _Slno is set only inside them.
            If _Slno.Length > 0 Then

                Dim RowsAffected As Integer = 0

                ' CheckCreditLimit opens its own connection, so it reads CREDIT_GIVEN as last
                ' committed, outside this transaction; the update that follows does run inside the
                ' transaction.
                Datatab = CheckCreditLimit(_Slno.Trim)
                If Not IsNothing(Datatab) Then

                    If Datatab.Rows.Count > 0 Then

                        ' A limit of 0, which is also what NVL gives for a missing limit, means
                        ' credit is not tracked, so CREDIT_GIVEN is left as it is.
                        If Datatab.Rows(0)("CREDIT_LIMIT") > 0 Then

                            ' The rounding precision is HON_DECIMAL capped at 3. Example: 2 stays
                            ' 2, while 4 becomes 3.
                            Decimals = Val(If(Datatab.Rows(0)("HON_DECIMAL") > 2, 3, Datatab.Rows(0)("HON_DECIMAL")))
                            _PrevValue = Datatab.Rows(0)("CREDIT_GIVEN") + _PrevValue
                            ' Math.Round on a Decimal uses banker's rounding by default. Example:
                            ' CREDIT_GIVEN 1000 plus a change of 430.465 gives 1430.465, which
                            ' rounds to 1430.46 at two places, not 1430.47.
                            _PrevValue = Convert.ToDouble(Math.Round(Convert.ToDecimal(_PrevValue), Decimals))
                            _OleDbCommand.Parameters.Clear()
                            ' The total is written back as an absolute value computed here, not as
                            ' an increment done in SQL.
                            Dim _Sqlquery1 As String = " UPDATE IPCREDITLIMIT SET CREDIT_GIVEN=" & Bind(_OleDbCommand, _PrevValue) & " WHERE IP_NO=" & Bind(_OleDbCommand, _Slno) & " "
                            _OleDbCommand.CommandText = _Sqlquery1
                            RowsAffected = _OleDbCommand.ExecuteNonQuery()

                            ' An update that hits no row aborts the whole batch.
                            If RowsAffected = 0 Then
                                Throw New Exception("NO ROW UPDATED. " & _Sqlquery1)
                            End If

                        End If

                    End If

                End If

            End If

            ' Commit comes only after every row and the credit update have succeeded; an exception
            ' at any earlier step leaves nothing saved.
            _OleDbTransaction.Commit()

            Success = "True"

        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' _OleDbTransaction is still Nothing when the failure happens before BeginTransaction,
            ' for example while opening the connection, so there is nothing to roll back.
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            Success = Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

        ' The result is the string "True" or Nothing, not a Boolean.
        Return Success

    End Function


#End Region

#Region " Cancel SERVICE ENTRY "

    ''' <summary>
    ''' Marks one service row cancelled by its serial, on its own connection and without a
    ''' transaction. It does not adjust IPCREDITLIMIT or flag any bill, which the cancel path of
    ''' InsertEquipServiceEntry does for credit. Returns True even when no row matched; on error,
    ''' Return Nothing in a Boolean function yields False.
    ''' </summary>
    Public Function CancelServiceEntry(ByVal _ServiceEntryDto As ServiceEntryDto) As Boolean

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbTransaction As OleDbTransaction


        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection


            Dim _sqlQueryString As String = "UPDATE PATSERVICE SET SVC_CANCEL = 'C' " & _
                                            "WHERE SV_SLNO = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceSlno) & " "



            _OleDbCommand.CommandText = _sqlQueryString


            _OleDbCommand.ExecuteNonQuery()

            ' The affected-row count from ExecuteNonQuery is not checked.
            Return True

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally


            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try


    End Function

#End Region

#Region " Delete SERVICE ENTRY "

    ''' <summary>
    ''' Removes the service row outright instead of flagging it, with the same return rules as
    ''' CancelServiceEntry: True whether or not a row was deleted, False on error, and no credit or
    ''' bill changes.
    ''' </summary>
    Public Function DeleteServiceEntry(ByVal _ServiceEntryDto As ServiceEntryDto) As Boolean

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbTransaction As OleDbTransaction


        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection


            Dim _sqlQueryString As String = "DELETE FROM PATSERVICE WHERE SV_SLNO = " & Bind(_OleDbCommand, _ServiceEntryDto.ServiceSlno) & " "

            _OleDbCommand.CommandText = _sqlQueryString


            _OleDbCommand.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally


            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try


    End Function

#End Region

#Region " List All SERVICE ENTRY by IPNO / OUCODE "

    ''' <summary>
    ''' Lists a patient's service rows for display. The first UNION ALL arm takes rows from the
    ''' DTO's outlet (PtPresentOutlet 'Y') and the second from every other outlet ('N'). Rows are
    ''' numbered within Restaurantflag groups, newest service date first. Service_Equip both filters
    ''' rows by their equipment flag and, when "Y", adds equipment name and code columns;
    ''' sHideCancel "Y" drops cancelled rows from both arms.
    ''' </summary>
    Public Function ListAllServiceEntry(ByVal _serviceEntryDto As ServiceEntryDto, Optional ByVal sOrder As String = "", Optional ByVal sSchemeNameDisplay As String = "N", Optional ByVal ScCode As String = "", _
                             Optional ByVal sHideCancel As String = "") As DataTable

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQueryString As String = ""
        Dim _Type As String = ""
        Dim _DataTable As New DataTable

        Try


            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' ROW_NUMBER restarts for each Restaurantflag value, so rows with and without a
            ' restaurant serial each get their own 1, 2, 3 sequence; SV_SLNO orders rows that
            ' share a service date.
            _SqlQueryString = "  SELECT ROW_NUMBER () OVER (Partition By Restaurantflag ORDER BY SVD_DATE desc,SV_SLNO) AS RowSlno,Restaurantflag, "
            _SqlQueryString &= "         PtPresentOutlet,          "
            _SqlQueryString &= "         ServiceNo, "
            _SqlQueryString &= "         IpNo, "
            _SqlQueryString &= "         OuCode, "
            _SqlQueryString &= "         OutletName, "
            _SqlQueryString &= "         ServiceDate, "
            _SqlQueryString &= "         ProcCode, "
            _SqlQueryString &= "         ProDesc, "
            _SqlQueryString &= "         DocCode, "
            _SqlQueryString &= "         DocName, "
            ' The equipment columns are added in three places, the outer list and each arm's
            ' select list, and must be kept in step, because UNION ALL pairs columns by position
            ' while the outer query picks them by name.
            If _serviceEntryDto.Service_Equip = "Y" Then
                _SqlQueryString &= "         Equipment, "
                _SqlQueryString &= "         Equipcode, "
            End If

            _SqlQueryString &= "         ServQty, "
            _SqlQueryString &= "         ServRate, "
            _SqlQueryString &= "         ServAmt, "
            _SqlQueryString &= "    SVN_DISAMT,SVN_DISPER, "
            _SqlQueryString &= "         ServcStatus, "
            _SqlQueryString &= "         ServcSlno, "
            _SqlQueryString &= "         FinYear, "
            _SqlQueryString &= "         PatientNo, "
            _SqlQueryString &= "         patientName, "
            _SqlQueryString &= "         SaCode, "
            _SqlQueryString &= "         Tottax,SVC_RESTAURANTSERIALNO,SCHEME,SVD_DATE,SV_SLNO,UserName "
            ' This arm's literal 'Y' marks rows saved at the outlet being viewed.
            _SqlQueryString &= "    FROM (SELECT 'Y' PtPresentOutlet,                  "
            _SqlQueryString &= "                 PATSERVICE.SVC_NO ServiceNo, "
            _SqlQueryString &= "                 PATSERVICE.IP_NO IpNo, "
            _SqlQueryString &= "                 PATSERVICE.OU_CODE AS OuCode, "
            _SqlQueryString &= "                 OUTLET.OUC_DESC AS OutletName, "
            If _serviceEntryDto.Service_Equip = "Y" Then
                _SqlQueryString &= "  EQUIPMENTS.EQ_NAME Equipment,"
                _SqlQueryString &= "  PATSERVICE.EQ_CODE Equipcode,"
            End If

            ' The service date is returned as 12-hour display text, while the raw SVD_DATE is also
            ' selected so the outer ROW_NUMBER can order by real time.
            _SqlQueryString &= "                 TO_CHAR (PATSERVICE.SVD_DATE, 'dd/MM/yyyy hh:mi:ss am') "
            _SqlQueryString &= "                    ServiceDate, "
            _SqlQueryString &= "                 PATSERVICE.PD_CODE ProcCode, "
            _SqlQueryString = _SqlQueryString & "                 decode(" & Bind(_OleDbCommand, sSchemeNameDisplay) & ",'Y',DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), '0', PRODESCRIPTION.PDC_DESC, SCHEMEDETl.SCHEME_DESC),PRODESCRIPTION.PDC_DESC) ProDesc, "
            _SqlQueryString &= "                 PATSERVICE.DO_CODE DocCode, "
            ' The doctor's name is prefixed with the salutation alias, or 'Dr.' when there is
            ' none; SALUTATION is outer-joined, so doctors without a salutation still appear.
            _SqlQueryString &= "               nvl(SALUTATION.SAC_ALIAS,'Dr.')||' '||  DOCTOR.DOC_NAME DocName, "
            _SqlQueryString &= "                 PATSERVICE.SVN_QTY ServQty, "
            _SqlQueryString &= "                 PATSERVICE.SVN_RATE ServRate, "
            ' ServAmt is rate × quantity less discount, rounded to 2 places. Example: rate 150,
            ' qty 3 and discount 20 give 430.
            _SqlQueryString &= "                 ROUND (TO_CHAR (PATSERVICE.SVN_RATE * PATSERVICE.SVN_QTY - nvl(PATSERVICE.SVN_DISAMT,0)), 2) "
            _SqlQueryString &= "                    AS ServAmt, "
            _SqlQueryString &= "                 PATSERVICE.SVN_DISAMT,nvl(PATSERVICE.SVN_DISPER,0) SVN_DISPER,"
            ' A null cancel flag is shown as 'A', so this column holds 'A' or the stored flag.
            _SqlQueryString &= "                 NVL (PATSERVICE.SVC_CANCEL, 'A') ServcStatus, "
            _SqlQueryString &= "                 PATSERVICE.SV_SLNO ServcSlno, "
            _SqlQueryString &= "                 PATSERVICE.SVC_FINYEAR FinYear, "
            _SqlQueryString &= "                 IPADMISS.PT_NO PatientNo, "
            _SqlQueryString &= "                 IPADMISS.PTC_PTNAME patientName, "
            _SqlQueryString &= "                 IPADMISS.SA_CODE SaCode, "
            _SqlQueryString &= "                 NVL(PATSERVICE.SVN_TOTTAX,0) Tottax,PATSERVICE.SVC_RESTAURANTSERIALNO,nvl(PATSERVICE.RPC_SCHEME,'N') SCHEME,PATSERVICE.SVD_DATE,"
            _SqlQueryString &= " PATSERVICE.SV_SLNO , NVL(USERS.USC_REALNAME,USERS.USC_NAME) UserName, "
            ' 'Y' when the row has a non-zero restaurant serial, otherwise 'N'; this is the
            ' partition key of the outer ROW_NUMBER.
            _SqlQueryString &= " Decode(Nvl(Patservice.Svc_Restaurantserialno,0),0,'N','Y') Restaurantflag "
            _SqlQueryString &= "            FROM PATSERVICE, "
            _SqlQueryString &= "                 IPADMISS, "
            _SqlQueryString &= "                 PRODESCRIPTION, "
            _SqlQueryString &= "                 DOCTOR, "
            _SqlQueryString &= "                 OUTLET, "
            _SqlQueryString &= "                 SALUTATION,USERS,SCHEMEDETl "
            If _serviceEntryDto.Service_Equip = "Y" Then
                _SqlQueryString &= " ,EQUIPMENTS"
            End If
            _SqlQueryString &= "           WHERE     IPADMISS.IP_NO = PATSERVICE.IP_NO "
            _SqlQueryString &= "                 AND PATSERVICE.PD_CODE = PRODESCRIPTION.PD_CODE "
            _SqlQueryString &= "                 AND PATSERVICE.DO_CODE = DOCTOR.DO_CODE "
            _SqlQueryString &= "                 AND PATSERVICE.OU_CODE = OUTLET.OU_CODE "
            ' USERS is outer-joined, so rows whose user code has no USERS record are still listed,
            ' with a null UserName.
            _SqlQueryString &= "                 AND PATSERVICE.US_CODE = USERS.US_CODE(+) "
            _SqlQueryString &= "          AND SCHEMEDETl.PD_CODE(+) = PRODESCRIPTION.PD_CODE "
            ' ScCode chooses which scheme's descriptions are joined for the ProDesc decode; the
            ' (+) markers keep procedures with no scheme description.
            _SqlQueryString = _SqlQueryString & "       AND SCHEMEDETl.SC_CODE(+) = " & Bind(_OleDbCommand, ScCode) & " "
            If _serviceEntryDto.Service_Equip = "Y" Then
                _SqlQueryString &= " AND PATSERVICE.EQ_CODE=EQUIPMENTS.EQ_CODE"
            End If

            ' The hide-cancel filter sits in the middle of this arm's WHERE but binds nothing, so
            ' it does not disturb the order of the markers around it.
            If sHideCancel = "Y" Then
                _SqlQueryString &= " AND NVL (PATSERVICE.SVC_CANCEL, 'A')='A' "
            End If

            _SqlQueryString &= "                 AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+) "
            ' In this arm the markers are bound in the order outlet, IP, equipment flag, then the
            ' optional ServiceNo; the second arm binds the scheme flag and ScCode again, because
            ' each "?" needs its own parameter.
            _SqlQueryString = _SqlQueryString & " AND PATSERVICE.OU_CODE = " & Bind(_OleDbCommand, _serviceEntryDto.OU_Code) & " "
            _SqlQueryString = _SqlQueryString & " AND PATSERVICE.IP_NO = " & Bind(_OleDbCommand, _serviceEntryDto.IP_No)
            _SqlQueryString = _SqlQueryString & " AND nvl(patservice.equipment,'N')=" & Bind(_OleDbCommand, _serviceEntryDto.Service_Equip)
            ' ServiceNo must not be Nothing: its Length is read in both arms, and the exception
            ' would end in the Catch with a Nothing result.
            If _serviceEntryDto.ServiceNo.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.SVC_NO = " & Bind(_OleDbCommand, _serviceEntryDto.ServiceNo)
            End If

            '///// CONSOL /////
            _SqlQueryString &= "          UNION ALL "
            _SqlQueryString &= "          SELECT 'N' PtPresentOutlet,                  "
            _SqlQueryString &= "                 PATSERVICE.SVC_NO ServiceNo, "
            _SqlQueryString &= "                 PATSERVICE.IP_NO IpNo, "
            _SqlQueryString &= "                 PATSERVICE.OU_CODE AS OuCode, "
            _SqlQueryString &= "                 OUTLET.OUC_DESC AS OutletName, "
            If _serviceEntryDto.Service_Equip = "Y" Then
                _SqlQueryString &= "  EQUIPMENTS.EQ_NAME Equipment,"
                _SqlQueryString &= "  PATSERVICE.EQ_CODE Equipcode,"
            End If
            _SqlQueryString &= "                 TO_CHAR (PATSERVICE.SVD_DATE, 'dd/MM/yyyy hh:mi:ss am') "
            _SqlQueryString &= "                    ServiceDate, "
            _SqlQueryString &= "                 PATSERVICE.PD_CODE ProcCode, "
            _SqlQueryString = _SqlQueryString & "                 decode(" & Bind(_OleDbCommand, sSchemeNameDisplay) & ",'Y',DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), '0', PRODESCRIPTION.PDC_DESC, SCHEMEDETl.SCHEME_DESC),PRODESCRIPTION.PDC_DESC) ProDesc, "
            _SqlQueryString &= "                 PATSERVICE.DO_CODE DocCode, "
            _SqlQueryString &= "                 nvl(SALUTATION.SAC_ALIAS,'Dr.')||' '||  DOCTOR.DOC_NAME DocName, "
            _SqlQueryString &= "                 PATSERVICE.SVN_QTY ServQty, "
            _SqlQueryString &= "                 PATSERVICE.SVN_RATE ServRate, "
            _SqlQueryString &= "                 ROUND (TO_CHAR (PATSERVICE.SVN_RATE * PATSERVICE.SVN_QTY - nvl(PATSERVICE.SVN_DISAMT,0)), 2) "
            _SqlQueryString &= "                    AS ServAmt, "
            _SqlQueryString &= "                 PATSERVICE.SVN_DISAMT,nvl(PATSERVICE.SVN_DISPER,0) SVN_DISPER,"
            _SqlQueryString &= "                 NVL (PATSERVICE.SVC_CANCEL, 'A') ServcStatus, "
            _SqlQueryString &= "                 PATSERVICE.SV_SLNO ServcSlno, "
            _SqlQueryString &= "                 PATSERVICE.SVC_FINYEAR FinYear, "
            _SqlQueryString &= "                 IPADMISS.PT_NO PatientNo, "
            _SqlQueryString &= "                 IPADMISS.PTC_PTNAME patientName, "
            _SqlQueryString &= "                 IPADMISS.SA_CODE SaCode, "
            _SqlQueryString &= "                 NVL(PATSERVICE.SVN_TOTTAX,0) Tottax,PATSERVICE.SVC_RESTAURANTSERIALNO,nvl(PATSERVICE.RPC_SCHEME,'N') SCHEME,PATSERVICE.SVD_DATE,"
            _SqlQueryString &= " PATSERVICE.SV_SLNO, NVL(USERS.USC_REALNAME,USERS.USC_NAME) UserName, "
            _SqlQueryString &= " Decode(Nvl(Patservice.Svc_Restaurantserialno,0),0,'N','Y') Restaurantflag "
            _SqlQueryString &= "            FROM PATSERVICE, "
            _SqlQueryString &= "                 IPADMISS, "
            _SqlQueryString &= "                 PRODESCRIPTION, "
            _SqlQueryString &= "                 DOCTOR, "
            _SqlQueryString &= "                 OUTLET, "
            _SqlQueryString &= "                 SALUTATION,USERS,SCHEMEDETl "
            If _serviceEntryDto.Service_Equip = "Y" Then
                _SqlQueryString &= " ,EQUIPMENTS "
            End If
            _SqlQueryString &= "           WHERE     IPADMISS.IP_NO = PATSERVICE.IP_NO "
            _SqlQueryString &= "                 AND PATSERVICE.PD_CODE = PRODESCRIPTION.PD_CODE "
            _SqlQueryString &= "                 AND PATSERVICE.DO_CODE = DOCTOR.DO_CODE "
            _SqlQueryString &= "                 AND PATSERVICE.OU_CODE = OUTLET.OU_CODE "
            _SqlQueryString &= "                 AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+) "
            _SqlQueryString &= "                 AND PATSERVICE.US_CODE = USERS.US_CODE(+) "

            _SqlQueryString &= "          AND SCHEMEDETl.PD_CODE(+) = PRODESCRIPTION.PD_CODE "
            _SqlQueryString = _SqlQueryString & "       AND SCHEMEDETl.SC_CODE(+) = " & Bind(_OleDbCommand, ScCode) & " "

            If _serviceEntryDto.Service_Equip = "Y" Then
                _SqlQueryString &= " AND PATSERVICE.EQ_CODE=EQUIPMENTS.EQ_CODE"
            End If
            ' The != on outlet makes this arm disjoint from the first, so no row is listed twice.
            _SqlQueryString = _SqlQueryString & " AND PATSERVICE.OU_CODE != " & Bind(_OleDbCommand, _serviceEntryDto.OU_Code) & " "
            _SqlQueryString = _SqlQueryString & " AND PATSERVICE.IP_NO = " & Bind(_OleDbCommand, _serviceEntryDto.IP_No)
            If _serviceEntryDto.ServiceNo.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.SVC_NO = " & Bind(_OleDbCommand, _serviceEntryDto.ServiceNo)
            End If

            If sHideCancel = "Y" Then
                _SqlQueryString &= " AND NVL (PATSERVICE.SVC_CANCEL, 'A')='A' "
            End If
            ' The closing parenthesis ends the FROM subquery opened before the first arm.
            _SqlQueryString = _SqlQueryString & " AND nvl(patservice.equipment,'N')=" & Bind(_OleDbCommand, _serviceEntryDto.Service_Equip) & ")"

            _OleDbCommand.CommandText = _SqlQueryString

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using


            Return _DataTable

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region " Get Info On Equipment Based Service Entry "

    ''' <summary>
    ''' Loads saved equipment-type service rows, for example to refill an edit form. ServiceNo,
    ''' ServiceSlno, IP_No and Service_FinYear each narrow the result only when non-empty, so a DTO
    ''' with all four empty returns every equipment row; none of them may be Nothing, since their
    ''' Length is read. Cancelled rows are included, with ServiceStatus 'A' standing for a null
    ''' flag.
    ''' </summary>
    Public Function GetInfoOnEquipServiceEntry(ByVal _serviceEntryDto As ServiceEntryDto, Optional ByVal sSchemeNameDisplay As String = "N", Optional ByVal ScCode As String = "") As DataTable

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQueryString As String = ""
        Dim _Type As String = ""
        Dim _DataTable As New DataTable

        Try


            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            _SqlQueryString = "SELECT"
            _SqlQueryString &= " PATSERVICE.PD_CODE ProcedureCode,"

            ' With sSchemeNameDisplay 'Y' the scheme's own description replaces the catalogue one
            ' when the scheme has one, as in the picker queries.
            _SqlQueryString = _SqlQueryString & " decode(" & Bind(_OleDbCommand, sSchemeNameDisplay) & ",'Y',DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), '0', prodescription.PDC_DESC, SCHEMEDETl.SCHEME_DESC),prodescription.PDC_DESC) ProcedureDesc,"
            ' The usage times come back as 24-hour text without seconds (14:07, for example),
            ' unlike the 12-hour format with seconds used when they are written.
            _SqlQueryString &= "  TO_CHAR (PD_USED_FROM, 'DD/MM/YYYY HH24:MI') AS FromDate,"
            _SqlQueryString &= "  TO_CHAR (PD_USED_TO, 'DD/MM/YYYY HH24:MI') AS ToDate,"

            _SqlQueryString &= " nvl(PATSERVICE.PDC_HOUR,'N') Hrly,"
            _SqlQueryString &= " PATSERVICE.PDC_MINHOUR MinHr,"
            _SqlQueryString &= " PATSERVICE.DO_CODE DoctorCode,"
            _SqlQueryString &= " doctor.DOC_NAME DoctorName,"
            _SqlQueryString &= " PATSERVICE.EQ_CODE Equipcode,"
            _SqlQueryString &= " EQUIPMENTS.EQ_NAME Equipment,"
            _SqlQueryString &= " PATSERVICE.SVN_QTY Qty,"
            _SqlQueryString &= " PATSERVICE.SVN_RATE HrlyRate,"
            _SqlQueryString &= " PATSERVICE.svn_disper HrlyRateDisc,"
            _SqlQueryString &= " PATSERVICE.svn_disamt,"
            _SqlQueryString &= " PATSERVICE.DA_CODE,"
            _SqlQueryString &= " PATSERVICE.SVD_DATE,"
            _SqlQueryString &= " PATSERVICE.US_CODE,"
            _SqlQueryString &= " PATSERVICE.SV_SLNO ServiceSlno , "
            _SqlQueryString &= " nvl(PATSERVICE.SVC_CANCEL,'A') ServiceStatus,"
            _SqlQueryString &= " PATSERVICE.BD_CODE, "
            _SqlQueryString &= " PATSERVICE.RC_CODE, "
            _SqlQueryString &= " PATSERVICE.IP_NO IpNo,"
            _SqlQueryString &= " PATSERVICE.OU_CODE,"
            _SqlQueryString &= " PATSERVICE.SVC_NO ServiceNo,"
            _SqlQueryString &= " PATSERVICE.svd_eddate,"
            _SqlQueryString &= " PATSERVICE.SVC_FINYEAR FinYear, "
            _SqlQueryString &= " PATSERVICE.equipment,"
            _SqlQueryString &= " PATSERVICE.RPC_SCHEME RPCInsured,"
            _SqlQueryString &= " PATSERVICE.SVC_PKCODE PKCODE,"
            _SqlQueryString &= " IP_COPAYMENTPER, "
            _SqlQueryString &= " IP_COPAYMENT,"
            _SqlQueryString &= " INS_SLNO,Patservice.Svc_Restaurantserialno "
            _SqlQueryString &= " FROM PATSERVICE, prodescription, progroup,doctor,Equipments,SCHEMEDETl  "
            _SqlQueryString &= " WHERE   prodescription.pd_code = patservice.pd_code"
            ' Each filter binds only when present, so the markers and the Bind calls stay in
            ' matching order whichever filters apply.
            If _serviceEntryDto.ServiceNo.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.svc_no = " & Bind(_OleDbCommand, _serviceEntryDto.ServiceNo)
            End If
            If _serviceEntryDto.ServiceSlno.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.sv_slno = " & Bind(_OleDbCommand, _serviceEntryDto.ServiceSlno)
            End If

            If _serviceEntryDto.IP_No.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.IP_NO =" & Bind(_OleDbCommand, _serviceEntryDto.IP_No)
            End If
            If _serviceEntryDto.Service_FinYear.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.SVC_FINYEAR=" & Bind(_OleDbCommand, _serviceEntryDto.Service_FinYear)
            End If
            ' Only equipment rows; non-equipment rows are served by GetInfoOnMultiServiceEntry.
            _SqlQueryString &= " AND	nvl(PATSERVICE.equipment,'N')='Y'"
            _SqlQueryString &= " AND	progroup.pg_code = prodescription.pg_code(+)"
            _SqlQueryString &= " AND	doctor.do_code = patservice.do_code(+)"
            ' This is an inner join, so a row whose EQ_CODE has no EQUIPMENTS record is left out.
            _SqlQueryString &= " AND PATSERVICE.EQ_CODE=EQUIPMENTS.EQ_CODE"
            _SqlQueryString &= " AND SCHEMEDETl.PD_CODE(+) = PRODESCRIPTION.PD_CODE "
            _SqlQueryString = _SqlQueryString & " AND SCHEMEDETl.SC_CODE(+) = " & Bind(_OleDbCommand, ScCode.Trim) & " "
            _SqlQueryString &= " order by  PATSERVICE.SV_SLNO "

            _OleDbCommand.CommandText = _SqlQueryString

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using


            Return _DataTable

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region


#Region " Get Info On Multi Based Service Entry "

    ''' <summary>
    ''' Loads saved non-equipment service rows with tax, discount authority and category, co-pay and
    ''' rate information. It uses the same optional filters as GetInfoOnEquipServiceEntry plus
    ''' ProcedureCode, and unlike it excludes cancelled rows. The description follows the
    ''' scheme-name flag and ScCode in the same way.
    ''' </summary>
    Public Function GetInfoOnMultiServiceEntry(ByVal _serviceEntryDto As ServiceEntryDto, Optional ByVal sSchemeNameDisplay As String = "N", Optional ByVal ScCode As String = "") As DataTable

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQueryString As String = ""
        Dim _Type As String = ""
        Dim _DataTable As New DataTable

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            _SqlQueryString = " SELECT"
            _SqlQueryString &= " PATSERVICE.PD_CODE ProCode,"
            ' Same scheme-description rule as the pickers: 'Y' shows SCHEME_DESC when the scheme
            ' has one for the procedure.
            _SqlQueryString = _SqlQueryString & "  decode(" & Bind(_OleDbCommand, sSchemeNameDisplay) & ",'Y',DECODE (NVL (SCHEMEDETl.SCHEME_DESC, '0'), '0', VW_PRODESCRIPTION.PDC_DESC, SCHEMEDETl.SCHEME_DESC),VW_PRODESCRIPTION.PDC_DESC)  ProDesc,"
            _SqlQueryString &= " nvl(VW_PRODESCRIPTION.PDN_TAXSPLITPER,0) TaxSplit,"
            _SqlQueryString &= " PATSERVICE.DO_CODE DocCode, "
            _SqlQueryString &= " doctor.DOC_NAME DoctorName,"
            _SqlQueryString &= " PATSERVICE.SVN_QTY Unit,"
            _SqlQueryString &= " nvl(PATSERVICE.SVN_RATE,0) Rate,"
            _SqlQueryString &= " nvl(PATSERVICE.svn_disper,0) DisPer,"
            _SqlQueryString &= " nvl(PATSERVICE.svn_disamt,0) DisAmt,"
            _SqlQueryString &= " NVL(PATSERVICE.SVN_TAXSPLITPER,0) TAXSPLITPER,"
            _SqlQueryString &= " PATSERVICE.DA_CODE DaCode,"
            _SqlQueryString &= " PATSERVICE.SVD_DATE ServDate, to_char(PATSERVICE.SVD_DATE,'dd/MM/yyyy hh:mi:ss am') ServiceDate,"
            _SqlQueryString &= " PATSERVICE.US_CODE UserCode,"
            _SqlQueryString &= " PATSERVICE.SV_SLNO ServSlno,"
            _SqlQueryString &= " nvl(PATSERVICE.SVC_CANCEL,'A') ServiceCancel, "
            _SqlQueryString &= " PATSERVICE.BD_CODE BedCode,"
            _SqlQueryString &= " PATSERVICE.RC_CODE RcCode,"
            _SqlQueryString &= " PATSERVICE.IP_NO IpNo, "
            _SqlQueryString &= " PATSERVICE.OU_CODE OutletCode,"
            _SqlQueryString &= " PATSERVICE.SVC_NO ServiceNo,"
            _SqlQueryString &= " PATSERVICE.SVC_PKCODE PKCODE,"
            _SqlQueryString &= " DISCOUNTAUTHORITY.DAC_DESC authority,"
            _SqlQueryString &= " patservice.SVC_FINYEAR FinYear, "
            _SqlQueryString &= " patservice.svd_eddate ServEditDate,"
            _SqlQueryString &= " NVL(RPC_SCHEME,'N') RPCInsur, "
            _SqlQueryString &= " nvl(IP_COPAYMENTPER,0) CoPayPer, "
            _SqlQueryString &= " nvl(IP_COPAYMENT,0) CoPayAmt,"
            _SqlQueryString &= " INS_SLNO InsurNo,"
            ' rateedit is always 'N' in this result; the catalogue's rate-edit flag comes back
            ' separately as PDC_RATEDIT.
            _SqlQueryString &= " 'N' rateedit,"
            _SqlQueryString &= " svn_hospitalrate HospitalRate, "
            _SqlQueryString &= " SVC_RATEINFO RateInfo,"
            _SqlQueryString &= " PATSERVICE.DC_CODE DCCODE,DISCOUNTCATEGORY.DCC_DESC DisCategory, "
            ' Tax amounts and percentage default to 0 when null and SVC_TAXONNET defaults to 'Y',
            ' so callers get numbers and a flag even for rows saved without tax data.
            _SqlQueryString &= "   PATSERVICE.SVC_TAXCODE, " & _
                            " nvl(PATSERVICE.SVN_TAXPER,0)SVN_TAXPER, " & _
                            " nvl(PATSERVICE.SVN_TOTTAX,0)SVN_TOTTAX, " & _
                            " nvl(PATSERVICE.SVN_TOTTAXCH,0)SVN_TOTTAXCH, " & _
                            " nvl(PATSERVICE.SVN_TOTTAXCR,0)SVN_TOTTAXCR, " & _
                            " nvl(PATSERVICE.SVC_TAXONNET,'Y')SVC_TAXONNET, " & _
                            " TAX.TXC_DESC, "
            _SqlQueryString &= " NVL(VW_PRODESCRIPTION.PDC_RATEDIT,'N') AS PDC_RATEDIT,Patservice.Svc_Restaurantserialno "
            _SqlQueryString &= " FROM PATSERVICE,VW_PRODESCRIPTION,progroup,doctor,"
            _SqlQueryString &= " DISCOUNTAUTHORITY,DISCOUNTCATEGORY,TAX,SCHEMEDETl "
            _SqlQueryString &= " WHERE  "

            _SqlQueryString &= " VW_PRODESCRIPTION.pd_code = patservice.pd_code  "

            If _serviceEntryDto.ServiceNo.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.svc_no = " & Bind(_OleDbCommand, _serviceEntryDto.ServiceNo)
            End If
            If _serviceEntryDto.ServiceSlno.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.sv_slno = " & Bind(_OleDbCommand, _serviceEntryDto.ServiceSlno)
            End If

            If _serviceEntryDto.IP_No.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.IP_NO =" & Bind(_OleDbCommand, _serviceEntryDto.IP_No)
            End If
            If _serviceEntryDto.Service_FinYear.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.SVC_FINYEAR=" & Bind(_OleDbCommand, _serviceEntryDto.Service_FinYear)
            End If
            If _serviceEntryDto.ProcedureCode.Length > 0 Then
                _SqlQueryString = _SqlQueryString & " AND PATSERVICE.PD_CODE=" & Bind(_OleDbCommand, _serviceEntryDto.ProcedureCode)
            End If
            ' ProcedureCode must not be Nothing either, since its Length is read above.
            _SqlQueryString &= " AND	nvl(PATSERVICE.equipment,'N')='N'"
            _SqlQueryString &= " AND	progroup.pg_code = VW_PRODESCRIPTION.pg_code(+)"
            _SqlQueryString &= " AND patservice.do_code=doctor.do_code(+)"
            _SqlQueryString &= " AND	patservice.DA_CODE=DISCOUNTAUTHORITY.DA_CODE(+)"
            _SqlQueryString &= " AND patservice.DC_CODE=DISCOUNTCATEGORY.DC_CODE(+)"
            '######## TAX on ######

            _SqlQueryString &= " AND patservice.SVC_TAXCODE=TAX.TX_CODE(+)"
            ' The view is matched on hospital code as well as procedure, so a row whose SVC_MHCODE
            ' has no catalogue entry for that procedure is not returned.
            _SqlQueryString &= " AND patservice.SVC_MHCODE=VW_PRODESCRIPTION.MH_CODE"


            ' Any cancel flag other than null or 'N' excludes the row.
            _SqlQueryString &= " AND	nvl(PATSERVICE.SVC_CANCEL,'N') = 'N'"
            _SqlQueryString &= " AND SCHEMEDETl.PD_CODE(+) = VW_PRODESCRIPTION.PD_CODE "
            _SqlQueryString = _SqlQueryString & " AND SCHEMEDETl.SC_CODE(+) = " & Bind(_OleDbCommand, ScCode.Trim) & " "
            _SqlQueryString &= " order by  PATSERVICE.SV_SLNO "

            _OleDbCommand.CommandText = _SqlQueryString

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using


            Return _DataTable

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region " Get Scheme Services Copay Percentage "

    ''' <summary>
    ''' Returns the highest co-pay percentage among SCHEMEIP rows for the hospital, scheme,
    ''' procedure and rcCode. An aggregate without GROUP BY always yields exactly one row, and NVL
    ''' makes it 0 when nothing matches, so on success the table always has one row; it is Nothing
    ''' only after an error.
    ''' </summary>
    Public Function GetSchemeServiceCopay(ByVal mhcode As String, ByVal sccode As String, ByVal PDcode As String, ByVal RCcode As String) As DataTable

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQueryString As String = ""
        Dim _Type As String = ""
        Dim _DataTable As New DataTable

        Try


            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' MAX picks the largest percentage when several SCHEMEIP rows match the same four
            ' keys.
            _SqlQueryString = " select NVL(max(SCN_COPAYPER),0)AS SCN_COPAYPER from schemeIP where SCC_MHCODE =" & Bind(_OleDbCommand, mhcode) & " "
            _SqlQueryString = _SqlQueryString & "AND SC_CODE =" & Bind(_OleDbCommand, sccode) & " and PD_CODE = " & Bind(_OleDbCommand, PDcode) & " and RC_CODE = " & Bind(_OleDbCommand, RCcode) & " "

            _OleDbCommand.CommandText = _SqlQueryString

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            _OleDbConnection.Close()
            Return _DataTable

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region " Get EQUIPMENT List "

    ''' <summary>
    ''' Active equipment, distinct by code and name and ordered by name descending. Unlike the
    ''' discount lists, SqlQueryString here is a search term, not SQL: it is upper-cased and bound
    ''' inside a substring pattern. A non-empty hospital code also filters on EQC_MHCODE.
    ''' </summary>
    Public Function GetEquipmentlist(Optional ByVal SqlQueryString As String = "", Optional ByVal Hoc_Code As String = "") As DataTable

        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQueryString As String = ""
        Dim _DataTable As New DataTable

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _SqlQueryString = "SELECT distinct EQ_CODE,EQ_NAME from EQUIPMENTS where EQ_STATUS='Y' "
            If SqlQueryString.Length > 0 Then
                _SqlQueryString = _SqlQueryString & "AND EQ_NAME like '%' || " & Bind(_OleDbCommand, SqlQueryString.ToUpper) & " || '%'"
            End If
            If Hoc_Code.Trim.Length > 0 Then
                _SqlQueryString = _SqlQueryString & "AND EQC_MHCODE=" & Bind(_OleDbCommand, Hoc_Code.Trim) & " "
            End If
            ' Descending order lists names from Z to A.
            _SqlQueryString &= " ORDER BY EQ_NAME desc "

            _OleDbCommand.CommandText = _SqlQueryString

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function

#End Region

#Region "Pakage Item Method"

    ''' <summary>
    ''' Passes page code, package code, IP number, procedure and the new and old quantities to
    ''' Get_Packageitem, with an empty literal as the seventh argument, and returns the function's
    ''' result as text; a NULL result becomes "0" and an error returns Nothing.
    ''' </summary>
    Public Function GetPackageItemAvail(ByVal PageCode As String, ByVal pkCode As String, ByVal ipNO As String, ByVal pdCode As String, ByVal Qty As String, ByVal OldQty As String) As String

        Dim appSetting As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQuery As String = ""
        Dim _status As String = ""

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()

            _OleDbCommand.Connection = _OleDbConnection
            _SqlQuery = "select Get_Packageitem(" & Bind(_OleDbCommand, PageCode) & "," & Bind(_OleDbCommand, pkCode) & "," & Bind(_OleDbCommand, ipNO) & "," & Bind(_OleDbCommand, pdCode) & "," & Bind(_OleDbCommand, Qty) & "," & Bind(_OleDbCommand, OldQty) & ",'')  from dual"

            _OleDbCommand.CommandText = _SqlQuery
            ' IIf evaluates all its arguments, so ExecuteScalar runs twice: once for the DBNull
            ' test and once for the value returned. Any side effect of Get_Packageitem therefore
            ' happens twice per call.
            _status = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar), _OleDbCommand.ExecuteScalar, 0)

            Return _status

        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try

    End Function

#End Region

#Region "Get the Credit Limit"
    ''' <summary>
    ''' Passes mode, IP number, insurance serial, hospital code and the covered and previously
    ''' covered amounts to FN_CREDITLIMIT and returns its result as text; a NULL becomes an empty
    ''' string and an error returns Nothing.
    ''' </summary>
    Public Function CreditLimit(ByVal Mode As String, ByVal IpNo As String, ByVal InsSlno As String, ByVal MhCode As String, ByVal Covered As String, ByVal PreCovered As String) As String


        Dim appSetting As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQuery As String = ""
        Dim _status As String = ""

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()

            _OleDbCommand.Connection = _OleDbConnection
            _SqlQuery = "SELECT FN_CREDITLIMIT(" & Bind(_OleDbCommand, Mode) & "," & Bind(_OleDbCommand, IpNo) & "," & Bind(_OleDbCommand, InsSlno) & "," & Bind(_OleDbCommand, MhCode) & "," & Bind(_OleDbCommand, Covered) & "," & Bind(_OleDbCommand, PreCovered) & ") FROM DUAL "

            _OleDbCommand.CommandText = _SqlQuery
            ' As in GetPackageItemAvail, IIf makes ExecuteScalar run twice, so FN_CREDITLIMIT is
            ' called twice per call.
            _status = IIf(IsDBNull(_OleDbCommand.ExecuteScalar) = False, _OleDbCommand.ExecuteScalar, "")


            Return _status
        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try

    End Function
#End Region

#Region "Check the Credit Limit"
    ''' <summary>
    ''' Reads the patient's credit limit and the amount already given, both 0 when null, plus the
    ''' hospital's decimal setting. When the patient has no IPCREDITLIMIT row the table is empty,
    ''' and InsertEquipServiceEntry then leaves credit untouched. This read runs on its own
    ''' connection, outside any caller's transaction.
    ''' </summary>
    Public Function CheckCreditLimit(ByVal IPNo As String) As DataTable

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter
        Dim _SqlQueryString As String = ""
        Dim _DataTable As New DataTable

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            _SqlQueryString = " SELECT NVL(CREDIT_LIMIT,0) CREDIT_LIMIT,NVL(CREDIT_GIVEN,0) CREDIT_GIVEN, "
            ' A scalar subquery: HOSPITAL must hold a single row, since more than one raises a
            ' database error and the method returns Nothing; a null HON_DECIMAL reads as 2.
            _SqlQueryString &= " (SELECT NVL(HON_DECIMAL,2) FROM HOSPITAL) HON_DECIMAL "
            _SqlQueryString &= " FROM IPCREDITLIMIT "
            ' The IP number is trimmed before binding, so padded input still matches.
            _SqlQueryString &= " WHERE IP_NO=" & Bind(_OleDbCommand, IPNo.Trim)

            _OleDbCommand.CommandText = _SqlQueryString

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable

        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try

    End Function
#End Region

#Region "Getting Previous Value"
    ''' <summary>
    ''' Returns the current credit-relevant net of one stored transaction, picked by TransType:
    ''' "PATSER" service rows (qty × rate − discount, active and on scheme), "PATVIS" visit rows
    ''' (rate − discount, with no quantity) and "PBILL" bill rows (their BMN_CREDIT). Example: a
    ''' PATSER row of qty 2 at 150 with discount 20 gives 280. Any other TransType leaves the
    ''' command text empty, so executing it fails and Nothing is returned.
    ''' </summary>
    Public Function GetPreviousValue(ByVal TransType As String, ByVal SlNo As String) As String


        Dim appSetting As New AppSettings
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim _SqlQuery As String = ""
        Dim _NewVal As String = ""

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()

            _OleDbCommand.Connection = _OleDbConnection
            ' The PATSER query matches the one InsertEquipServiceEntry uses for edits, so both
            ' compute the stored net the same way.
            If TransType = "PATSER" Then
                _SqlQuery = "SELECT ((SVN_QTY*SVN_RATE)-NVL(SVN_DISAMT,0)) NETAMOUNT FROM PATSERVICE WHERE SV_SLNO = " & Bind(_OleDbCommand, SlNo) & " AND NVL(SVC_CANCEL,'N') = 'N' AND NVL(PATSERVICE.RPC_SCHEME,'N')='Y' "
            ElseIf TransType = "PATVIS" Then
                _SqlQuery = "SELECT (NVL(VSN_RATE,0)-NVL(VSN_DISAMT,0)) NETAMOUNT FROM PATVISIT WHERE VS_SLNO = " & Bind(_OleDbCommand, SlNo) & " AND NVL(VSC_CANCEL,'N') = 'N' AND NVL(PATVISIT.RPC_SCHEME,'N')='Y' "
            ElseIf TransType = "PBILL" Then
                _SqlQuery = "SELECT BMN_CREDIT NETAMOUNT FROM PBILLMAST WHERE BMC_SLNO = " & Bind(_OleDbCommand, SlNo) & " AND NVL(BMC_CANCEL,'N') = 'N'  "
            End If

            _OleDbCommand.CommandText = _SqlQuery
            _NewVal = _OleDbCommand.ExecuteScalar

            Return _NewVal
        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try

    End Function
#End Region

#Region "Get Service Summary"
    ''' <summary>
    ''' Totals a patient's active services per procedure for one hospital code: total quantity
    ''' (datacount), gross, discount and net, ordered by description. Example: two rows of one
    ''' procedure, qty 2 at 100 with discount 10 and qty 1 at 100 with no discount, give datacount
    ''' 3, Gross 300, Discount 10 and Net 290, because SUM skips the null discount.
    ''' </summary>
    Public Function getServiceSummary(ByVal ipNo As String, ByVal mhCode As String) As DataTable

        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim appSetting As New AppSettings
        Dim _OleDbDataAdapter As OleDbDataAdapter

        Dim _SqlQueryString As String = ""
        Dim _DataTable As New DataTable

        Try

            _OleDbConnection.ConnectionString = appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            _SqlQueryString = "select  SUM(PATSERVICE.SVN_QTY) datacount,IPADMISS.PT_NO PatientNo,IPADMISS.PTC_PTNAME patientName,PRODESCRIPTION.PD_CODE, "
            _SqlQueryString = _SqlQueryString & " PRODESCRIPTION.PDC_DESC,SUM(PATSERVICE.SVN_RATE*PATSERVICE.SVN_QTY ) Gross,SUM(PATSERVICE.SVN_DISAMT ) Discount,  "
            ' Net is gross minus summed discount; when every discount in a group is null, Discount
            ' is null and so is Net.
            _SqlQueryString = _SqlQueryString & " SUM(PATSERVICE.SVN_RATE*PATSERVICE.SVN_QTY ) - SUM(PATSERVICE.SVN_DISAMT ) Net  "
            _SqlQueryString = _SqlQueryString & " from PATSERVICE,IPADMISS,PRODESCRIPTION "
            _SqlQueryString = _SqlQueryString & " where  IPADMISS.IP_NO = PATSERVICE.IP_NO AND PATSERVICE.PD_CODE = PRODESCRIPTION.PD_CODE "
            ' Only rows with a null or 'N' cancel flag are summed, and only for the given hospital
            ' code.
            _SqlQueryString = _SqlQueryString & " and PATSERVICE.IP_NO= " & Bind(_OleDbCommand, ipNo) & " and PATSERVICE.SVC_MHCODE = " & Bind(_OleDbCommand, mhCode) & " and NVL(PATSERVICE.SVC_CANCEL,'N') = 'N' "
            _SqlQueryString = _SqlQueryString & " GROUP by IPADMISS.PT_NO ,IPADMISS.PTC_PTNAME , PRODESCRIPTION.PD_CODE,PRODESCRIPTION.PDC_DESC  "
            _SqlQueryString = _SqlQueryString & " Order by PRODESCRIPTION.PDC_DESC "

            _OleDbCommand.CommandText = _SqlQueryString

            Using _OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using

            Return _DataTable

        Catch ex As Exception

            appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally

            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()

        End Try

    End Function
#End Region

End Class
