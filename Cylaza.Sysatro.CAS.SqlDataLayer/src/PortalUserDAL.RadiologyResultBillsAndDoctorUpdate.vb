' Runs the portal's database work for hospital codes, radiology result bills, radiology print
' data, free appointment slots and doctor-mapping updates. Each query method opens its own
' connection from AppSettings, sends SQL with bound values, loads rows into a DataTable or reads a
' scalar, and disposes the command and connection in Finally. On failure most methods log through
' SaveTextToFile and return Nothing or False, but getfreeslotavailability rethrows.
' UpdateDrDetails runs all its statements in one transaction. The shared helpers
' AddInListParameters and DbText build Oracle IN-list binds and turn Nothing into text before
' binding.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Data.OracleClient
Imports System.Reflection
Imports System.Data.Common


Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Returns every HO_CODE row from HOSPITAL, read through the default connection string rather
    ''' than GetConnectionString. Callers must tell Nothing, which means failure, apart from an
    ''' empty table, which means no rows.
    ''' </summary>
    Public Function GetDefaultHospital() As DataTable
        Dim oAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim strSearchQry As String = ""
        Try

            objOleDbConnection.ConnectionString = oAppSettings.GetDefaultConnectionString("")
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            strSearchQry = " SELECT HO_CODE FROM HOSPITAL "
            objOleDbCommand.CommandText = strSearchQry
            ' Load reads the whole result set, and the Using block closes the reader before the
            ' connection is closed.
            Using dataReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(dataReader)
            End Using
            objOleDbConnection.Close()
            Return dt
        Catch ex As Exception
            ' This log entry reads HttpContext.Current.Request.RawUrl, so the catch path relies on
            ' there being a current web request.
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the scan results for one bill (BMC_SLNO = BillNo) that have been entered and are
    ''' top-level procedures. Each result is joined to its bill master, bill detail and procedure
    ''' description, and to the patient where one exists. Rows are sorted newest bill first, then by
    ''' bill number and procedure description.
    ''' </summary>
    Public Function GetRadiologyResultBills(ByVal BillNo As String, Optional ByVal DrViewEnabled As String = "N", Optional ByVal multidbclinic As String = "N", Optional ByVal mhcode As String = "") As DataTable
        Dim dt As New DataTable
        Dim oAppSettings As New AppSettings
        Dim objOleDbCommand As New OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim strSearchQry As String = ""
        Try

            ' The per-hospital connection is used only when both conditions hold. For example,
            ' multidbclinic "Y" with an empty mhcode still falls back to GetConnectionString.
            If multidbclinic = "Y" AndAlso mhcode <> "" Then
                objOleDbConnection.ConnectionString = oAppSettings.GetDefaultConnectionString(mhcode)
            Else
                objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            End If
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            strSearchQry = " SELECT BILLDETL.BDC_RADORDERNO SRC_RADORDERNO, "
            strSearchQry += "         SCANRESULT.SCAN_NO, "
            strSearchQry += "         SCANRESULT.IP_NO, "
            strSearchQry += "         BILLMAST.BMC_SLNO, "
            strSearchQry += "         BILLMAST.BM_NO, "
            ' The date comes back as dd/mm/yyyy text. The ORDER BY uses the raw BMD_DATE column,
            ' so sorting stays chronological and not alphabetical.
            strSearchQry += "         to_char(BILLMAST.BMD_DATE,'dd/mm/yyyy') BMD_DATE, "
            ' DECODE turns 'I' into 'IP' and every other value, NULL included, into 'OP'.
            strSearchQry += "         DECODE (BILLMAST.BMC_IPOPIND, 'I', 'IP', 'OP') BMC_IPOPIND, "
            strSearchQry += "         DECODE (BILLMAST.BMC_IPOP, 'I', 'IP', 'OP') BMC_IPOP, "
            strSearchQry += "         BILLMAST.PT_NO, "
            strSearchQry += "         INITCAP (BILLMAST.PTC_NAME) PTC_NAME, "
            strSearchQry += "         SCANRESULT.PD_CODE, SCANRESULT.TSC_PDCODESUB, "
            strSearchQry += "         PRODESCRIPTION.PG_CODE, "
            strSearchQry += "         INITCAP (PRODESCRIPTION.PDC_DESC) PDC_DESC, "
            strSearchQry += "         BMC_MOBILENO, "
            ' The NVL defaults make these flag columns always read 'Y'/'N'-style text and never
            ' NULL for callers.
            strSearchQry += "         NVL (SCANRESULT.SCAN_CHECKED, 'N') SCAN_CHECKED, "
            strSearchQry += "         NVL (PTC_PTTYPE, 'N') PTC_PTTYPE, "
            strSearchQry += "         NVL (PTC_MLC, 'N') PTC_MLC, "
            strSearchQry += "         NVL (BMC_ER, 'N') BMC_ER, "
            strSearchQry += "         NVL (SCAN_PRINTED, 'N') SCAN_PRINTED, "
            strSearchQry += "         NVL (SCAN_ENTERED, 'N') SCAN_ENTERED, "
            strSearchQry += "         PATIENT.PTC_EMAIL, "
            strSearchQry += "         SCANRESULT.BMC_CNT, "
            strSearchQry += "         NVL(SCAN_DOCTORVIEW,'N') SCAN_DOCTORVIEW "
            strSearchQry += "    FROM SCANRESULT, "
            strSearchQry += "         BILLMAST, "
            strSearchQry += "         PRODESCRIPTION, "
            strSearchQry += "         PATIENT, "
            strSearchQry += "         BILLDETL "
            ' The Oracle (+) outer join keeps scan results whose patient row is missing. For those
            ' rows PTC_EMAIL comes back NULL.
            strSearchQry += "   WHERE     SCANRESULT.PT_NO = PATIENT.PT_NO(+) "
            strSearchQry += "         AND SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            strSearchQry += "         AND BILLDETL.BMC_SLNO = BILLMAST.BMC_SLNO "
            strSearchQry += "         AND SCANRESULT.PD_CODE = BILLDETL.PD_CODE "
            strSearchQry += "         AND SCANRESULT.BMC_CNT = BILLDETL.BMC_CNT "
            strSearchQry += "         AND PRODESCRIPTION.PD_CODE = SCANRESULT.PD_CODE "
            ' Results still not entered, and sub-procedure rows that carry a TSC_PDCODESUB, are
            ' left out.
            strSearchQry += "         AND NVL (SCANRESULT.SCAN_ENTERED, 'N') = 'Y' "
            strSearchQry += "         AND SCANRESULT.TSC_PDCODESUB IS NULL "
            strSearchQry += "         AND SCANRESULT.BMC_SLNO = ? "
            ' This filter depends only on mhcode and not on multidbclinic. So mhcode "X" with
            ' multidbclinic "N" still filters on MH_CODE, but over the standard connection. The
            ' check where the parameter is added below must use the same condition.
            If mhcode <> "" Then
                strSearchQry += "         AND BILLMAST.MH_CODE = ? "
            End If
            strSearchQry += "       ORDER BY BILLMAST.BMD_DATE DESC, BILLMAST.BM_NO, PRODESCRIPTION.PDC_DESC "
            objOleDbCommand.CommandText = strSearchQry
            ' OLE DB binds ? placeholders by position, not by name. These must stay in the
            ' order of the placeholders: BillNo, which matches BMC_SLNO, then mhcode when given.
            objOleDbCommand.Parameters.AddWithValue("@BillNo", If(BillNo, ""))
            If mhcode <> "" Then
                objOleDbCommand.Parameters.AddWithValue("@MhCode", If(mhcode, ""))
            End If
            Using dataReader As OleDbDataReader = objOleDbCommand.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns SCAN_NO, SCANDATA and SRC_HTMLDATA for one bill, restricted to lists of bill counts
    ''' and procedure codes and to one SRC_MHCODE. It uses OracleClient with named binds and the
    ''' ForFunc connection strings. A Nothing argument makes Trim throw, which is caught and turned
    ''' into a Nothing result.
    ''' </summary>
    Public Function GetRadiologyResultDetilsForprint(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal pd_code As String, ByVal mh_code As String, Optional ByVal multidbclinic As String = "N") As DataTable
        Dim oAppSettings As New AppSettings
        Dim objOracleConnection As New OracleConnection
        Dim objCmd As New OracleCommand
        Dim dt As New DataTable
        Dim strQry As String = ""
        Try

            If multidbclinic = "Y" AndAlso mh_code <> "" Then
                objOracleConnection.ConnectionString = oAppSettings.GetDefaultConnectionStringForFunc(mh_code)
            Else
                objOracleConnection.ConnectionString = oAppSettings.GetConnectionStringForFunc()
            End If

            objOracleConnection.Open()
            objCmd.Connection = objOracleConnection

            strQry += "              SELECT SCAN_NO,"
            strQry += "          SCANDATA,"
            strQry += "          scanresult.SRC_HTMLDATA"
            strQry += "     FROM scanresult,"
            strQry += "          FORMATEDFORM,"
            strQry += "          DOCTOR,"
            strQry += "          prodescription"
            ' The outer joins keep scan rows that have no matching form or radiologist doctor.
            strQry += "    WHERE     scanresult.FORMID = FORMATEDFORM.FORMID(+)"
            strQry += "          AND scanresult.SRC_RADDOCODE = doctor.do_code(+)"
            strQry += "          AND scanresult.PD_CODE = prodescription.pd_code"
            strQry += "          AND scanresult.bmc_slno = :BmcSlno"
            ' Each comma-separated value becomes its own bind. For example, BmcCnt "1,2" yields
            ' ":BmcCnt0,:BmcCnt1", and pd_code "'A1','B2'" yields ":PdCode0,:PdCode1" bound to A1
            ' and B2. OracleClient binds by name, so it does not matter that these are added
            ' before BmcSlno and MhCode.
            strQry += "          AND scanresult.bmc_cnt IN (" & AddInListParameters(objCmd, "BmcCnt", BmcCnt.Trim) & ")"
            strQry += "          AND scanresult.pd_code IN (" & AddInListParameters(objCmd, "PdCode", pd_code.Trim) & ")"
            strQry += "          AND SRC_MHCODE = :MhCode"

            objCmd.CommandText = strQry
            objCmd.Parameters.AddWithValue("BmcSlno", BmcSlno.Trim)
            objCmd.Parameters.AddWithValue("MhCode", mh_code.Trim)

            Using dataReader As OracleDataReader = objCmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            objOracleConnection.Close()
            Return dt
        Catch ex As Exception
            ' This log omits the exception object and the request URL, so unlike the OleDb methods
            ' it does not depend on HttpContext.
            oAppSettings.SaveTextToFile("RadiologyDAL ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            ' Close runs again here so the connection is released on the failure path too; closing
            ' an already closed connection does no harm.
            objOracleConnection.Close()
            objCmd.Dispose()
            objOracleConnection.Dispose()
            oAppSettings = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Asks the database function fn_getminmaxfreeslot for a doctor's free slot and returns its
    ''' text, or 'NIL-NIL' when the function yields NULL. It always uses GetConnectionString.
    ''' Failures are logged and rethrown wrapped in a new Exception, so callers must catch them.
    ''' </summary>
    Public Function getfreeslotavailability(ByVal v_docslno As String, ByVal v_appdate As DateTime, ByVal v_prefertime As DateTime, ByVal v_docode As String, ByVal v_reqcnt As Integer, ByVal v_mhcode As String) As String
        Dim oAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim strResult As String
        Dim strSearchQry As String = ""
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            ' The placeholders bind by position in this order: doctor serial, date, time, doctor
            ' code, mhcode. The AddWithValue calls below follow the same order. v_reqcnt is an
            ' Integer, so concatenating it puts only a numeric literal into the SQL.
            strSearchQry = "Select NVL(" _
                           & "fn_getminmaxfreeslot(?," _
                           & "To_DATE(?,'dd/MM/yyyy')," _
                           & "to_date(?,'hh24:mi')," _
                           & "?," & v_reqcnt & ",?)" _
                     & ",'NIL-NIL') from dual "


            objOleDbCommand.CommandText = strSearchQry
            objOleDbCommand.Parameters.AddWithValue("@DocSlno", If(v_docslno, ""))
            ' Both values are formatted with the invariant culture, so the text always matches the
            ' 'dd/MM/yyyy' and 'hh24:mi' masks. Only the date part of v_appdate and the time part
            ' of v_prefertime are used; for example, a prefer time of 14:30 is sent as "14:30".
            objOleDbCommand.Parameters.AddWithValue("@AppDate", v_appdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            objOleDbCommand.Parameters.AddWithValue("@PreferTime", v_prefertime.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture))
            objOleDbCommand.Parameters.AddWithValue("@DoCode", If(v_docode, ""))
            objOleDbCommand.Parameters.AddWithValue("@MhCode", If(v_mhcode, ""))
            ' Selecting from dual always returns exactly one row, and the NVL keeps that value
            ' from being NULL.
            strResult = objOleDbCommand.ExecuteScalar()

            Return strResult
        Catch ex As Exception
            oAppSettings.SaveTextToFile("PortalUserDAL ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For each DTO, looks up portalmultidoctor by mapped doctor code and the DTO's MH_CODE. An
    ''' existing row gets its status updated if it differs; otherwise a full new row is inserted
    ''' under a freshly fetched serial. All items share one transaction, so the result is True only
    ''' if every item succeeded. Any failure rolls back the whole batch and returns False. The
    ''' mhcode argument is used only for the serial lookup, while the rows use dto.MhCode.
    ''' </summary>
    Function UpdateDrDetails(ByVal doctorMappingSetDto As List(Of DrMappingSettingsDTO), ByVal mhcode As String)
        Dim oAppSettings As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim strSql As String = ""
        Dim ClassDbFunctions As New ClassDbFunctions
        Dim Query As String = ""
        Dim slno As String = ""
        Dim Dt As New DataTable
        Dim qrystr As String = ""
        Dim objOleDbTransaction As OleDbTransaction = Nothing
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString()
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' Every command on a connection with a pending OleDb transaction must carry that
            ' transaction, which is why it is assigned to the shared command at once.
            objOleDbTransaction = objOleDbConnection.BeginTransaction()
            objOleDbCommand.Transaction = objOleDbTransaction
            For Each item As DrMappingSettingsDTO In doctorMappingSetDto
                Dim dto = item
                ' A new table is made for each item so that rows from the previous lookup cannot
                ' decide this item's branch.
                Dt.Clear()
                Dt = New DataTable()
                qrystr = "SELECT nvl(pmc_status,'N') pmc_status "
                qrystr += "  FROM portalmultidoctor  "
                qrystr += "  where  PMN_MAPDOCODE=?  "
                qrystr += "  AND  MH_CODE=?  "
                objOleDbCommand.CommandText = qrystr
                ' OleDb binds by position, so the old parameters must be cleared before each
                ' statement reuses the command. Otherwise stale values would shift into the new
                ' placeholders.
                objOleDbCommand.Parameters.Clear()
                objOleDbCommand.Parameters.AddWithValue("@MapDoCode", DbText(dto.PmcMAPDoCode))
                objOleDbCommand.Parameters.AddWithValue("@MhCode", DbText(dto.MhCode))
                Using da As OleDbDataReader = objOleDbCommand.ExecuteReader()
                    Dt.Load(da)
                End Using
                If Dt.Rows.Count > 0 Then
                    ' The stored status defaults to 'N' and both sides are upper-cased. So a NULL
                    ' stored status compared with a DTO status of "n" counts as equal and is not
                    ' updated. Only the first matching row is compared, but the UPDATE changes
                    ' every row that matches.
                    If Not Dt.Rows(0)("pmc_status").ToString().ToUpper() = dto.PmcStatus.ToString().ToUpper() Then
                        qrystr = " UPDATE portalmultidoctor "
                        qrystr += "  SET pmc_status= ? "
                        qrystr += "  where  PMN_MAPDOCODE=?  "
                        qrystr += "  AND  MH_CODE=?  "
                        objOleDbCommand.CommandText = qrystr
                        objOleDbCommand.Parameters.Clear()
                        objOleDbCommand.Parameters.AddWithValue("@Status", DbText(dto.PmcStatus))
                        objOleDbCommand.Parameters.AddWithValue("@MapDoCode", DbText(dto.PmcMAPDoCode))
                        objOleDbCommand.Parameters.AddWithValue("@MhCode", DbText(dto.MhCode))
                        objOleDbCommand.ExecuteNonQuery()
                    End If
                Else
                    ' The current year is put into the call as a literal, and only mhcode is
                    ' bound.
                    strSql = "Select fb_last_PPDslno(" & DateTime.Now.Year & ",?) from dual"
                    objOleDbCommand.CommandText = strSql
                    objOleDbCommand.Parameters.Clear()
                    objOleDbCommand.Parameters.AddWithValue("@MhCode", If(mhcode, ""))
                    slno = objOleDbCommand.ExecuteScalar()
                    Query = " INSERT INTO portalmultidoctor (pmc_slno , "
                    Query += "                                   do_code , "
                    Query += "                                   pmc_docname , "
                    Query += "                                   dp_code , "
                    Query += "                                   pmc_dpname , "
                    Query += "                                   sp_code , "
                    Query += "                                   pmc_spname , "
                    Query += "                                   mh_code , "
                    Query += "                                   pmc_status  , "
                    Query += "                                   us_code   , "
                    Query += "                                   pmd_eddate,"
                    Query += "                                   DOC_IMAGEPATH,"
                    Query += "                                   PMN_MAPDOCODE,"
                    Query += "                                   PMN_MAPDPCODE,"
                    Query += "                                   PMN_MAPLOCCODE,"
                    Query += "                                   PMC_MAPLOCATION,"
                    Query += "                                   PMN_MAPHOSPCODE,"
                    Query += "                                   PMC_MAPHOSPITAL) "
                    ' There are 17 placeholders for 18 columns because pmd_eddate takes SYSDATE.
                    ' The parameters below must follow the column order with that column skipped.
                    Query += "     VALUES (?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "               SYSDATE  , "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?, "
                    Query += "             ?) "
                    objOleDbCommand.CommandText = Query
                    objOleDbCommand.Parameters.Clear()
                    objOleDbCommand.Parameters.AddWithValue("@Slno", DbText(slno))
                    objOleDbCommand.Parameters.AddWithValue("@DoCode", DbText(dto.PmcDoCode))
                    objOleDbCommand.Parameters.AddWithValue("@DocName", DbText(dto.PmcDocName))
                    objOleDbCommand.Parameters.AddWithValue("@DpCode", DbText(dto.PmcDpCode))
                    objOleDbCommand.Parameters.AddWithValue("@DpName", DbText(dto.PmcDpname))
                    objOleDbCommand.Parameters.AddWithValue("@SpCode", DbText(dto.PmcSpCode))
                    objOleDbCommand.Parameters.AddWithValue("@SpName", DbText(dto.PmcSpName))
                    objOleDbCommand.Parameters.AddWithValue("@MhCode", DbText(dto.MhCode))
                    objOleDbCommand.Parameters.AddWithValue("@Status", DbText(dto.PmcStatus))
                    objOleDbCommand.Parameters.AddWithValue("@UsCode", DbText(dto.UsCode))
                    objOleDbCommand.Parameters.AddWithValue("@ImagePath", DbText(dto.PmcImagePath))
                    objOleDbCommand.Parameters.AddWithValue("@MapDoCode", DbText(dto.PmcMAPDoCode))
                    objOleDbCommand.Parameters.AddWithValue("@MapDpCode", DbText(dto.PmcMAPDpCode))
                    objOleDbCommand.Parameters.AddWithValue("@MapLocCode", DbText(dto.PmcMAPLocCode))
                    objOleDbCommand.Parameters.AddWithValue("@MapLocation", DbText(dto.PmcMAPLocation))
                    objOleDbCommand.Parameters.AddWithValue("@MapHosCode", DbText(dto.PmcMAPHosCode))
                    objOleDbCommand.Parameters.AddWithValue("@MapHospital", DbText(dto.PmcMAPHospital))
                    objOleDbCommand.ExecuteNonQuery()

                End If
            Next
            ' The commit runs only after every item has succeeded, so a batch is never left half
            ' written.
            objOleDbTransaction.Commit()
            objOleDbConnection.Close()

            Return True
        Catch ex As Exception
            ' The transaction is still Nothing if Open or BeginTransaction failed, in which case
            ' there is nothing to roll back.
            If objOleDbTransaction IsNot Nothing Then
                If objOleDbTransaction IsNot Nothing Then objOleDbTransaction.Rollback()
            End If
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits list on commas and trims each item. It strips one pair of surrounding single quotes
    ''' and turns doubled quotes back into one, so "'O''Neil'" binds as O'Neil. It adds one string
    ''' parameter per item, named prefix plus index, and returns the names joined as ":p0,:p1". A
    ''' quoted value cannot contain a comma, because the split happens first. An empty list still
    ''' yields one parameter holding an empty string.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal cmd As OracleCommand, ByVal prefix As String, ByVal list As String) As String
        Dim names As New List(Of String)
        Dim i As Integer = 0
        For Each part As String In list.Split(","c)
            Dim item As String = part.Trim()
            ' The length check keeps a lone "'" as it is, rather than stripping it to nothing.
            If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                item = item.Substring(1, item.Length - 2).Replace("''", "'")
            End If
            Dim name As String = prefix & i.ToString()
            cmd.Parameters.AddWithValue(name, item)
            names.Add(":" & name)
            i += 1
        Next
        Return String.Join(",", names.ToArray())
    End Function

    ''' <summary>
    ''' Turns Nothing into an empty string and anything else into its ToString text, so every bound
    ''' value is a String.
    ''' </summary>
    Private Shared Function DbText(ByVal value As Object) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.ToString()
    End Function

End Class
