' Reads operation-note details and active master lists from an OLE DB database, each call
' returning its rows as a DataTable. Every method follows the same pattern: it opens a new
' connection from AppSettings.GetConnectionString, reads the schema prefix from GetClinicalUser
' into the class-level sClinicalUser, builds one SELECT, and loads the reader into a new table.
' The per-note methods filter on the note code passed in. The list methods return rows whose
' status flag is 'Y', sorted by description. On any exception the method writes a log entry
' through SaveTextToFile and returns Nothing, and the command and connection are disposed in
' Finally on both paths.
Imports System.Data.OleDb
Imports System.Web
Partial Public Class OperationNotesDAL

    ''' <summary>
    ''' Returns the circulating nurse names recorded against one operation note, with one column,
    ''' CIRCULATINGENAME. A note with no nurses gives an empty table that still has its column,
    ''' while Nothing means the query failed, so callers must tell those two cases apart.
    ''' </summary>
    Public Function GetCirculatingNurse(ByVal Ot_code As Long) As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser

            ' sClinicalUser is prepended directly to the table name, so it must end in its own
            ' separator, such as a trailing dot, or be empty. The Long is formatted as plain
            ' digits, so Ot_code 1205 yields "... where OTNOTE_CODE=1205".
            sSqlString = "Select CIRCULATINGENAME from " & sClinicalUser & "opera_circulatingnurse where OTNOTE_CODE=" & Ot_code

            dbCmd.CommandText = sSqlString
            ' The Using block closes the reader before the table is returned, and DataTable.Load
            ' builds the columns from the reader's schema, so the result stays usable after the
            ' connection is disposed.
            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using

            Return dtInvCatg
        Catch ex As Exception
            ' The log entry joins the class and method name, the exception message and the current
            ' request's raw URL. Because it reads HttpContext.Current, it assumes the call runs
            ' inside a web request.
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return in either Try or Catch, so the connection is released
            ' whether the load succeeded or failed.
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Same shape as GetCirculatingNurse, but it reads SCRUBNURSENAME from OPERA_SCRUBNURSE for the
    ''' given operation note.
    ''' </summary>
    Public Function GetScrubNurse(ByVal Ot_code As Long) As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser
            sSqlString = "Select SCRUBNURSENAME from " & sClinicalUser & "OPERA_SCRUBNURSE where OTNOTE_CODE=" & Ot_code
            dbCmd.CommandText = sSqlString
            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the anaesthesia codes recorded on a note, each paired with its description from the
    ''' ANASTHESIA master table.
    ''' </summary>
    Public Function GetAnaesthesia(ByVal Ot_code As Long) As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try

            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()
            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser
            ' This is an inner join on AS_CODE, written in the FROM-list style with the join
            ' condition in WHERE. A recorded code that has no matching ANASTHESIA row is left out
            ' of the result rather than returned with a blank description.
            sSqlString = "select OPERA_ANAESTHESIATYPE.AS_CODE,ANASTHESIA.AS_DESC from " & sClinicalUser & "ANASTHESIA, " & sClinicalUser & "OPERA_ANAESTHESIATYPE where OPERA_ANAESTHESIATYPE.AS_CODE=ANASTHESIA.AS_CODE " & _
                        " and OPERA_ANAESTHESIATYPE.OTNOTE_CODE=" & Ot_code
            dbCmd.CommandText = sSqlString

            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the same OPERA_ANAESTHESIATYPE rows as GetAnaesthesia, but joins them on AN_CODE to
    ''' the anestype table, returning an_code and anc_desc instead.
    ''' </summary>
    Public Function GetTblAnaesthesia(ByVal Ot_code As Long) As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()
            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser
            ' anestype is named without the sClinicalUser prefix, so it is resolved in the
            ' connection's default schema, while OPERA_ANAESTHESIATYPE is read from the prefixed
            ' schema.
            sSqlString = "select OPERA_ANAESTHESIATYPE.an_code,anestype.anc_desc from anestype, " & sClinicalUser & "OPERA_ANAESTHESIATYPE where OPERA_ANAESTHESIATYPE.AN_CODE=anestype.AN_CODE " & _
                         " and OPERA_ANAESTHESIATYPE.OTNOTE_CODE=" & Ot_code
            dbCmd.CommandText = sSqlString

            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the wound-closure entries of one note, each given as a closure description (WO_DESC)
    ''' and a suture material description (SM_DESC).
    ''' </summary>
    Public Function GetWoundClosure(ByVal Ot_code As Long) As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser

            ' sSqlString is still empty here, so this concatenation simply starts the statement.
            ' Each later line appends a condition that ends in "AND ", which the final OTNOTE_CODE
            ' filter completes.
            sSqlString = sSqlString & "SELECT  " & _
                            " WO_DESC, SM_DESC" & _
                            " FROM " & sClinicalUser & "OPERA_WOUNDCLOSURE," & sClinicalUser & "WOUNDCLOSURE," & sClinicalUser & "SUTURMAT" & _
                            " WHERE "
            sSqlString = sSqlString & "OPERA_WOUNDCLOSURE.WO_CODE = WOUNDCLOSURE.WO_CODE AND "
            sSqlString = sSqlString & "OPERA_WOUNDCLOSURE.SM_CODE= SUTURMAT.SM_CODE AND "

            ' All three tables are inner-joined, so an entry whose WO_CODE or SM_CODE has no
            ' master row is dropped from the result.
            sSqlString = sSqlString & "OPERA_WOUNDCLOSURE.OTNOTE_CODE =" & Ot_code
            dbCmd.CommandText = sSqlString

            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the implants used on one note: the count, the item description, the sizes, and the
    ''' implant name taken from IMPLANTMAST.
    ''' </summary>
    Public Function GetImplantUsed(ByVal Ot_code As Long) As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser

            sSqlString = " SELECT " & _
                        "OPERA_IMPLANTS.TOTALNO, " & _
                        "OPERA_IMPLANTS.ITC_DESC, " & _
                        "OPERA_IMPLANTS.SIZES, " & _
                        "IMPLANTMAST.IMPLANT_DESC " & _
                        "FROM " & sClinicalUser & "OPERA_IMPLANTS," & sClinicalUser & "IMPLANTMAST " & _
                        "WHERE "
            ' This inner join on IMPLANT_CODE means an implant row whose code is absent from
            ' IMPLANTMAST does not appear in the result.
            sSqlString = sSqlString & "OPERA_IMPLANTS.IMPLANT_CODE = IMPLANTMAST.IMPLANT_CODE AND "

            sSqlString = sSqlString & "OPERA_IMPLANTS.OTNOTE_CODE =" & Ot_code
            dbCmd.CommandText = sSqlString

            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the post-operative medication orders of a note, along with dosage, route and unit
    ''' details and a readable period description.
    ''' </summary>
    Public Function GetPostOpOrders(ByVal Ot_code As Long) As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser

            ' DECODE turns the period letter into a word, with NVL treating a null as 'D'. A null
            ' period and any letter not listed, for example 'X', both fall through to 'Days',
            ' while 'T' gives 'To be continued'. MEDROUTE and UOM carry no sClinicalUser prefix.
            sSqlString = " SELECT " & _
                "VSN_DAYS, " & _
                "VSC_MEDICINE, " & _
                "BRAND_NAME,REMARKs,DSC_DESC," & _
                "OTPOSTORDERS.MR_CODE, " & _
                "OTPOSTORDERS.UN_CODE, " & _
                "OTC_PERIODTYPE, " & _
                "RM_CODE, " & _
                "OTC_STRENGTH,UNC_ALIAS,MR_DESC,VSN_DOSAGE,VSN_NUMBER," & _
               "         DECODE (NVL(OTC_PERIODTYPE,'D'), " & _
               "                 'H', 'Hours', " & _
               "                 'D', 'Days', " & _
               "                 'W', 'Weeks', " & _
               "                 'M', 'Months', " & _
               "                 'Y', 'Years', " & _
               "                 'T', 'To be continued', " & _
               "                 'Days') " & _
               "            PeriodTypeDesc,VSN_QTY " & _
                " FROM  " & sClinicalUser & "OTPOSTORDERS," & sClinicalUser & "DOSAGEMAST,MEDROUTE,UOM WHERE "

            ' The (+) marks are Oracle outer joins, so an order is still returned when its
            ' DS_CODE, MR_CODE or UN_CODE has no master row; the looked-up columns such as
            ' DSC_DESC or UNC_ALIAS are then null.
            sSqlString = sSqlString & " OTPOSTORDERS.DS_CODE= DOSAGEMAST.DS_CODE(+) AND OTPOSTORDERS.MR_CODE= MEDROUTE.MR_CODE(+) "
            sSqlString = sSqlString & " AND OTPOSTORDERS.UN_CODE= UOM.UN_CODE(+) "
            sSqlString = sSqlString & " AND OTPOSTORDERS.OTNOTE_CODE= " & Ot_code
            dbCmd.CommandText = sSqlString

            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active operating tables as a code and a description, ordered by description. The
    ''' optional flag chooses between two source tables.
    ''' </summary>
    Public Function GetOTTable(Optional ByVal TblFrom As String = "") As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser
            ' Only the exact value "Y" selects OTTABLES, which is unprefixed and returns OTC_DESC.
            ' The default "" and any other value, such as "y", read the prefixed OTTABLE and
            ' return OT_DESC, so the second column's name depends on the flag.
            If TblFrom = "Y" Then
                sSqlString = "Select OT_CODE, OTC_DESC from OTTABLES where OTC_STATUS='Y' order by OTC_DESC"
            Else
                sSqlString = "Select OT_CODE, OT_DESC from " & sClinicalUser & "OTTABLE where OT_STATUS = 'Y' order by OT_DESC"
            End If

            dbCmd.CommandText = sSqlString
            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the active positions as POS_CODE and POS_DESC, ordered by description, for use as a
    ''' lookup list.
    ''' </summary>
    Public Function GetPosition() As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser

            sSqlString = "Select POS_CODE, POS_DESC from " & sClinicalUser & "POSITION where POS_STATUS = 'Y' order by POS_DESC"
            dbCmd.CommandText = sSqlString
            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active intra-operative investigations as INTRA_CODE and INTRA_DESC, ordered by
    ''' description.
    ''' </summary>
    Public Function GetIntraOperativeInvgst() As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser

            sSqlString = "Select INTRA_CODE, INTRA_DESC from " & sClinicalUser & "INTRAOPERATIVE where INTRA_STATUS = 'Y' order by INTRA_DESC"
            dbCmd.CommandText = sSqlString
            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active specimens, optionally limited to a single DP_CODE.
    ''' </summary>
    Public Function GetSpecimens(Optional ByVal dpCode As String = "") As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser

            sSqlString = "Select SPECI_CODE, SPECI_DESC from " & sClinicalUser & "SPECIMENMAST where SPECI_STATUS = 'Y' "
            ' With dpCode "" no filter is added, so every active specimen is returned. With "12"
            ' the text becomes "... SPECI_STATUS = 'Y'  AND DP_CODE=? order by SPECI_DESC" and
            ' "12" is bound to the "?". OLE DB binds "?" placeholders by position rather than by
            ' name, so any further placeholder needs its parameter added in the same order.
            If dpCode <> "" Then
                sSqlString = sSqlString & " AND DP_CODE=?"
                dbCmd.Parameters.AddWithValue("DP_CODE", dpCode)
            End If
            sSqlString = sSqlString & " order by SPECI_DESC"

            dbCmd.CommandText = sSqlString
            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active drain types, with the same optional DP_CODE filter as GetSpecimens.
    ''' </summary>
    Public Function GetDrainType(Optional ByVal dpCode As String = "") As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser

            sSqlString = "Select DRAINTYPE_CODE, DRAINTYPE_DESC from " & sClinicalUser & "DRAINTYPEMAST "
            sSqlString = sSqlString & "where DRAINTYPE_STATUS = 'Y' "
            ' The filter must be appended before the ORDER BY clause, because putting the AND
            ' after the ordering would produce invalid SQL. The parameter is bound positionally to
            ' the single "?".
            If dpCode <> "" Then
                sSqlString = sSqlString & " AND DP_CODE=?"
                dbCmd.Parameters.AddWithValue("DP_CODE", dpCode)
            End If
            sSqlString = sSqlString & " order by DRAINTYPE_DESC"

            dbCmd.CommandText = sSqlString
            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active dressings as DRES_CODE and DRES_DESC, ordered by description. It takes no
    ''' filter.
    ''' </summary>
    Public Function GetDressings() As DataTable
        Dim dtInvCatg As New DataTable
        Dim objCommon As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim dbCmd As New OleDbCommand

        Dim sSqlString As String = ""

        Try
            dbConn.ConnectionString = objCommon.GetConnectionString()
            dbConn.Open()

            dbCmd.Connection = dbConn
            sClinicalUser = objCommon.GetClinicalUser

            sSqlString = "Select DRES_CODE, DRES_DESC from " & sClinicalUser & "DRESSMAST where DRES_STATUS = 'Y' order by DRES_DESC"
            dbCmd.CommandText = sSqlString
            Using dbRd = dbCmd.ExecuteReader()
                dtInvCatg.Load(dbRd)
            End Using
            Return dtInvCatg
        Catch ex As Exception
            objCommon.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbCmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

End Class
