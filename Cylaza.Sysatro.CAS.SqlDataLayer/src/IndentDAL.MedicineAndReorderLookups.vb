' Builds and runs parameterised SQL over OleDb to fill lookup lists (hospitals, stores, medicine
' groups, medicines, medicine categories), to read reorder and pending-quantity figures for an
' item, and to decide whether a store requisition passes an approval check. Each method opens its
' own connection from AppSettings, builds the SQL text piece by piece, and adds a positional "?"
' parameter each time it appends a placeholder, so parameters stay in placeholder order. Results
' are loaded into a DataTable, and the command and connection are disposed in Finally. Several
' methods branch on GetHospitalSettings().CentralHospital, which switches to the multi-hospital
' tables or adds a hospital filter. On any exception a method logs through SaveTextToFile and
' returns Nothing (or False), so callers must handle a missing table.
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IndentDAL

#Region "Variable Declaration"
#End Region

#Region "LookUps"
    ''' <summary>
    ''' In central mode, when CurMhCode is given, that hospital's row is read without the MHC_STATUS
    ''' filter and joined by UNION ALL to the active hospitals that match sWord. The active list
    ''' excludes CurMhCode so the row does not appear twice. Because OleDb binds "?" by position,
    ''' parameters go in text order. For example, CurMhCode "H01" and sWord "cen" bind H01, CEN,
    ''' CEN, CEN, H01. Otherwise HOSPITAL is read under the same MH_CODE/MHC_DESC/MHC_ALIAS column
    ''' names, but without MHC_CENTRALSTORECLINIC.
    ''' </summary>
    Public Function GetMultiHospitalList(Optional ByVal sWord As String = "", Optional ByVal CurMhCode As String = "", Optional sFilter As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oMultiHospitalList As DataTable
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        oCommand = New OleDbCommand
        oMultiHospitalList = New DataTable
        Dim sBuilder As String = ""
        Dim sOrderFields As String = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            oCommand.Connection = oConnection

            '''changed on 12may2016 for MultiHospital clinic CHPL-158
            If GetHospitalSettings().CentralHospital Then
                ' This first SELECT has no status filter, so the current hospital is listed even
                ' when it is inactive.
                If CurMhCode.Trim.Length > 0 Then
                    sBuilder = " SELECT MULTIHOSPITAL.MH_CODE,UPPER(MULTIHOSPITAL.MHC_DESC) MHC_DESC,MHC_ALIAS,NVL(MULTIHOSPITAL.MHC_CENTRALSTORECLINIC,'N')  MHC_CENTRALSTORECLINIC FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MH_CODE=?  "
                    oCommand.Parameters.AddWithValue("?", CurMhCode)
                    ' The ORDER BY appended at the end applies to the whole union, so the current
                    ' hospital is sorted among the other rows rather than kept at the top.
                    sBuilder += " UNION ALL "
                End If
                sBuilder += " SELECT MULTIHOSPITAL.MH_CODE,UPPER(MULTIHOSPITAL.MHC_DESC) MHC_DESC,MHC_ALIAS,NVL(MULTIHOSPITAL.MHC_CENTRALSTORECLINIC,'N')  MHC_CENTRALSTORECLINIC FROM MULTIHOSPITAL WHERE MULTIHOSPITAL.MHC_STATUS='Y'  "
                If (sWord.Trim.Length > 0) Then
                    ' The '%' || ? || '%' pattern makes a contains-match in SQL. The search word
                    ' is uppercased here to match the UPPER() columns, and each of the three
                    ' placeholders needs its own parameter.
                    sBuilder &= " AND (UPPER(MULTIHOSPITAL.MH_CODE) LIKE '%' || ? || '%' OR UPPER(MULTIHOSPITAL.MHC_ALIAS) LIKE '%' || ? || '%' OR UPPER(MULTIHOSPITAL.MHC_DESC) LIKE '%' || ? || '%') "
                    oCommand.Parameters.AddWithValue("?", sWord.ToUpper)
                    oCommand.Parameters.AddWithValue("?", sWord.ToUpper)
                    oCommand.Parameters.AddWithValue("?", sWord.ToUpper)
                End If
                If CurMhCode.Trim.Length > 0 Then
                    ' Removes the current hospital from the active list because the first SELECT
                    ' already returned it.
                    sBuilder += " AND UPPER(MULTIHOSPITAL.MH_CODE) NOT IN (?) "
                    oCommand.Parameters.AddWithValue("?", CurMhCode)
                End If
                ' sFilter is appended as raw SQL after the WHERE conditions and binds no
                ' parameters. It must therefore start with an AND-style condition and end with
                ' whitespace, because the ORDER BY that follows has no leading space.
                If sFilter.Trim.Length > 0 Then
                    sBuilder &= sFilter
                End If
                sBuilder += "ORDER BY MHC_DESC "
            Else
                ' Without central mode there is a single hospital table, so there is no status
                ' column, no current-code handling and no sFilter.
                sBuilder = " SELECT HOSPITAL.HO_CODE MH_CODE ,UPPER(HOSPITAL.HOC_NAME)  MHC_DESC ,HOSPITAL.HOC_NAME MHC_ALIAS FROM HOSPITAL   "
                If (sWord.Trim.Length > 0) Then
                    sBuilder &= " WHERE  (UPPER(HOSPITAL.HO_CODE) LIKE '%' || ? || '%' OR UPPER(HOSPITAL.HOC_NAME) LIKE '%' || ? || '%') "
                    oCommand.Parameters.AddWithValue("?", sWord.ToUpper)
                    oCommand.Parameters.AddWithValue("?", sWord.ToUpper)
                End If
                sBuilder &= "ORDER BY HOSPITAL.HOC_NAME "
            End If
            '''upto here on 12may2016


            oCommand.CommandText = sBuilder
            ' Load drains every row into the table before the reader is disposed. The connection
            ' is closed only after that.
            Using oReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oMultiHospitalList.Load(oReader)
            End Using
            oConnection.Close()
            Return oMultiHospitalList
        Catch ex As Exception
            ' Logs the class name, method name, message and the current request's raw URL, then
            ' gives Nothing to the caller instead of rethrowing.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                        System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                        System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    
    ''' <summary>
    ''' Returns active stores joined to PSTPARAM on ST_CODE, restricted to MhCode in central mode
    ''' and matched on code, alias, PSTPARAM description or store description. The search condition
    ''' is always added. With an empty sWord the pattern reduces to '%%', which matches any non-null
    ''' value, so nearly all active stores come back.
    ''' </summary>
    Public Function GetStoreList(Optional ByVal sWord As String = "", Optional ByVal MhCode As String = "", Optional ByVal Mode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oStoreList As DataTable
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        oCommand = New OleDbCommand
        oStoreList = New DataTable
        Dim sBuilder As String = ""
        Dim sOrderFields As String = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            oCommand.Connection = oConnection

            sBuilder = " SELECT INITCAP(STC_DESC) STC_DESC,INITCAP(PSC_DESC) PSC_DESC,PSTPARAM.ST_CODE,STC_ALIAS FROM PSTPARAM,STORE "
            sBuilder &= "WHERE PSTPARAM.ST_CODE=STORE.ST_CODE "
            sBuilder &= "AND STC_STATUS='Y'  "
            If GetHospitalSettings().CentralHospital Then
                ' MhCode is bound only in this branch. In central mode it comes first, followed by
                ' the four search-word parameters.
                sBuilder = sBuilder + " AND PSC_MHCODE=? "
                oCommand.Parameters.AddWithValue("?", MhCode)
            End If
            sBuilder &= " AND ( UPPER(PSTPARAM.ST_CODE) LIKE '%' || ? || '%' OR UPPER(STC_ALIAS) LIKE '%' || ? || '%' OR UPPER(PSC_DESC) LIKE '%' || ? || '%' OR UPPER(STC_DESC) LIKE '%' || ? || '%'  ) "
            oCommand.Parameters.AddWithValue("?", sWord.ToUpper)
            oCommand.Parameters.AddWithValue("?", sWord.ToUpper)
            oCommand.Parameters.AddWithValue("?", sWord.ToUpper)
            oCommand.Parameters.AddWithValue("?", sWord.ToUpper)
            sBuilder &= "ORDER BY PSC_DESC  "
            ' Any non-empty Mode caps the list at 50 rows. ROWNUM sits in an outer query over the
            ' ordered inner select, so the first 50 in PSC_DESC order are kept rather than 50
            ' unsorted rows.
            If Mode.Length > 0 Then sBuilder = "SELECT * FROM (" & sBuilder & ") WHERE ROWNUM <= 50"
            oCommand.CommandText = sBuilder
            Using oReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oStoreList.Load(oReader)
            End Using
            oConnection.Close()
            Return oStoreList
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
         System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active medicine groups, optionally filtered by a contains-match on the description.
    ''' The result is always capped at 50 rows.
    ''' </summary>
    Public Function GetMedicineGroup(Optional ByVal Searchval As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oMedGroupitem As DataTable
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        oCommand = New OleDbCommand
        oMedGroupitem = New DataTable
        Dim sBuilder As String = ""
        Dim sOrderFields As String = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sBuilder = " SELECT MG_CODE, MGC_DESC FROM MEDGROUP WHERE MGC_STATUS='Y'  "
            If Searchval.Length > 0 Then
                sBuilder &= " AND UPPER(MGC_DESC) like '%' || ? || '%'"
                oCommand.Parameters.AddWithValue("?", Searchval.ToUpper)
            End If
            sBuilder &= " order by MGC_DESC"
            ' The sort is inside the inline view, so ROWNUM applies after ordering by MGC_DESC.
            sBuilder = "SELECT * FROM (" & sBuilder & ") WHERE ROWNUM <= 50"
            oCommand.CommandText = sBuilder
            Using oReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oMedGroupitem.Load(oReader)
            End Using

            oConnection.Close()
            Return oMedGroupitem
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
         System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Joins MEDDESC to MEDGROUP, so a medicine whose group code has no MEDGROUP row is never
    ''' listed. A Nothing or empty mgCode or Searchval adds no filter. Parameters are bound as group
    ''' code, then the search word twice. For example, mgCode "ab" and Searchval "para" bind AB,
    ''' PARA, PARA. The group code is uppercased before binding, so it matches only codes stored in
    ''' upper case.
    ''' </summary>
    Public Function GetMedicine(Optional ByVal Searchval As String = "", Optional ByVal mgCode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oMedGroupitem As DataTable
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        oCommand = New OleDbCommand
        oMedGroupitem = New DataTable
        Dim sBuilder As String = ""
        Dim sOrderFields As String = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sBuilder = " SELECT IT_CODE, INITCAP(ITC_DESC) ITC_DESC,MEDDESC.MG_CODE,MEDGROUP.MGC_DESC,UPPER(ITC_ALIAS) ITC_ALIAS FROM MEDDESC,MEDGROUP WHERE ITC_STATUS='Y' AND  MEDDESC.MG_CODE=MEDGROUP.MG_CODE  "
            If Not IsNothing(mgCode) Then
                If mgCode.Length > 0 Then
                    sBuilder &= " AND MEDDESC.MG_CODE=?"
                    oCommand.Parameters.AddWithValue("?", mgCode.ToUpper())
                End If
            End If
            If Not IsNothing(Searchval) Then
                If Searchval.Length > 0 Then
                    ' One search word is matched against both description and alias, so the same
                    ' value is bound to both placeholders.
                    sBuilder &= " AND ( UPPER(ITC_DESC) like '%' || ? || '%' OR  UPPER(ITC_ALIAS) like '%' || ? || '%' ) "
                    oCommand.Parameters.AddWithValue("?", Searchval.ToUpper)
                    oCommand.Parameters.AddWithValue("?", Searchval.ToUpper)
                End If
            End If
            sBuilder &= " order by ITC_DESC "
            ' Always limited to the first 50 medicines in ITC_DESC order.
            sBuilder = "SELECT * FROM (" & sBuilder & ") WHERE ROWNUM <= 50"
            oCommand.CommandText = sBuilder
            Using oReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oMedGroupitem.Load(oReader)
            End Using

            oConnection.Close()
            Return oMedGroupitem
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
         System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads MEDCATEGORY with no status filter, so inactive categories are listed as well. A blank
    ''' SelAll caps the result at 50 rows, and any non-blank value returns every matching category.
    ''' </summary>
    Public Function GetMedicineCategory(Optional ByVal Searchval As String = "", Optional ByVal SelAll As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oMedGroupitem As DataTable
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        oCommand = New OleDbCommand
        oMedGroupitem = New DataTable
        Dim sBuilder As String = ""
        Dim sOrderFields As String = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sBuilder = " SELECT MC_CODE,INITCAP(MCC_DESC) MCC_DESC,MCC_ALIAS FROM MEDCATEGORY "
            If Not IsNothing(Searchval) Then
                If Searchval.Length > 0 Then
                    ' The base query has no WHERE clause, so the search condition opens one here
                    ' instead of appending AND.
                    sBuilder &= " WHERE UPPER(MCC_DESC) like '%' || ? || '%'"
                    oCommand.Parameters.AddWithValue("?", Searchval.ToUpper)
                End If
            End If
            sBuilder &= " order by MCC_DESC"
            If SelAll.Trim.Length = 0 Then sBuilder = "SELECT * FROM (" & sBuilder & ") WHERE ROWNUM <= 50"
            oCommand.CommandText = sBuilder
            Using oReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oMedGroupitem.Load(oReader)
            End Using

            oConnection.Close()
            Return oMedGroupitem
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
         System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
#End Region


#Region "Get PendingQty"


    ''' <summary>
    ''' Returns the reminder level, reorder quantity and quantity on hand for one item at one
    ''' outlet, together with the pending quantity from vw_itempendingmarkqty. The view is
    ''' inner-joined on outlet and item, so a pair with no row in the view returns an empty table.
    ''' NVL turns only a null QTY into 0. Item and outlet codes are trimmed before binding, in the
    ''' order item, then outlet.
    ''' </summary>
    Public Function GetReorderLevel(ByVal itemCode As String, ByVal outletCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oDataSet As DataTable
        Dim iCnt As Integer
        Dim oConnection As OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        oConnection = New OleDbConnection
        Dim sBuilder As String = ""

        oDataSet = New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            sBuilder = "SELECT"

            sBuilder += " PHAMEDDETL.ITN_REMINLVL,PHAMEDDETL.ITN_REORDERQTY, PHAMEDDETL.ITN_QOH,NVL(QTY,0) PEND_QTY "
            sBuilder += " FROM PHAMEDDETL,vw_itempendingmarkqty "
            sBuilder += " WHERE  PHAMEDDETL.IT_CODE =?"
            oCommand.Parameters.AddWithValue("?", itemCode.Trim.ToString)
            sBuilder += " AND PHAMEDDETL.OU_CODE =?"
            oCommand.Parameters.AddWithValue("?", outletCode.Trim.ToString)
            ' These two join conditions tie the view row to the same outlet and item as the
            ' PHAMEDDETL row.
            sBuilder += " AND  PHAMEDDETL.OU_CODE = vw_itempendingmarkqty.ou_code "
            sBuilder += " AND PHAMEDDETL.IT_CODE =vw_itempendingmarkqty.it_code "

            oCommand.CommandText = sBuilder

            Using dr As OleDbDataReader = oCommand.ExecuteReader()
                oDataSet.Load(dr)
            End Using
            ' No explicit Close is made here; the Dispose in Finally releases the connection.
            Return oDataSet

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
         System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Sums, over requisition lines whose header is neither closed nor cancelled, the requested
    ''' quantity minus supplied and cancelled quantities. Nulls in the supplied and cancelled
    ''' columns count as 0. For example, SRN_QTY 10, SRN_SUPQTY 4 and SRN_CANQTY null give 10 - (4 +
    ''' 0) = 6. Because the SUM has no GROUP BY, the table always holds exactly one row. That row
    ''' has PEND_QTY 0 when no line matches, and the value is rounded to 2 decimals.
    ''' </summary>
    Public Function GetpendingQty(ByVal itemCode As String, ByVal outletCode As String, Optional ByVal storecode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oDataSet As DataTable
        Dim iCnt As Integer
        Dim oConnection As OleDbConnection
        Dim oCommand As OleDbCommand = New OleDbCommand
        oConnection = New OleDbConnection
        Dim sBuilder As String = ""

        oDataSet = New DataTable

        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            ' The NVL around the SUM covers the case where no lines match and the SUM would
            ' otherwise be null.
            sBuilder = " SELECT ROUND(NVL (SUM (STRMEDDETL.SRN_QTY - (Nvl(STRMEDDETL.SRN_SUPQTY,0) +  Nvl(STRMEDDETL.SRN_CANQTY,0))), '0'),2) PEND_QTY  "
            sBuilder &= "  FROM STRMEDDETL, STRMEDMAST "
            sBuilder &= " WHERE     STRMEDMAST.SRC_SLNO = STRMEDDETL.SRC_SLNO "
            sBuilder &= "       AND STRMEDDETL.IT_CODE=? "
            oCommand.Parameters.AddWithValue("?", itemCode.Trim.ToString)
            ' VB compares Nothing as equal to "", so both a Nothing and an empty storecode skip
            ' the store filter. When present, the store parameter sits between the item and outlet
            ' parameters.
            If storecode <> "" Then
                sBuilder &= "       AND STRMEDMAST.ST_CODE = ? "
                oCommand.Parameters.AddWithValue("?", storecode.Trim.ToString)
            End If
            sBuilder &= "       AND STRMEDMAST.OU_CODE = ? "
            oCommand.Parameters.AddWithValue("?", outletCode.Trim.ToString)
            '''changed on 12may2016 for MultiHospital clinic CHPL-158
            If GetHospitalSettings().CentralHospital Then
                sBuilder &= "   AND STRMEDDETL.SDC_MHCODE = ?"
                ' The hospital code comes from the session key "HoCode". That key must be set in
                ' central mode; otherwise ToString fails, the method logs the error and returns
                ' Nothing.
                oCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            '''upto here for MultiHospital clinic CHPL-158 dt on 12may2016


            sBuilder &= "       AND NVL(STRMEDMAST.SRC_CLOSE,'N') = 'N' "
            sBuilder &= "       AND NVL(STRMEDMAST.SRC_CANCEL,'N') = 'N'   "


            oCommand.CommandText = sBuilder
            Using ord1 As OleDbDataReader = oCommand.ExecuteReader()
                oDataSet.Load(ord1)
            End Using

            Return oDataSet
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                                       System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try


    End Function
#End Region

    ''' <summary>
    ''' Runs two queries in sequence. When StoreRqtTo is "S", it first reads the approval setting
    ''' for the outlet, and for the store if one is given. It then loads the INTENTAUTH rows for the
    ''' requisition serial number, narrowing them to the setting's type when that is "G" or "D". If
    ''' any row has status N or Y, the result is True only when the setting was "N". If there is no
    ''' such row, the result is True. Any exception returns False.
    ''' </summary>
    Public Function CheckForIntentAuthentication(ByVal _storereqDto As StoreNewRequisitionDto) As Boolean
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand
        Dim sBuilder As String = ""
        Dim stopappro As String = ""
        Dim oTable As New DataTable
        Dim oparField As String = ""
        Dim iCheckApproval As Boolean
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            If _storereqDto.StoreRqtTo = "S" Then
                sBuilder = " SELECT NVL(OUC_APPROVAL,'N') OUC_APPROVAL FROM OUTLETSTOREAPPROVAL   "
                sBuilder &= " WHERE OU_CODE =?  "
                oCommand.Parameters.AddWithValue("?", _storereqDto.outletCode)
                If _storereqDto.StoreCode.Length > 0 Then
                    sBuilder &= " AND ST_CODE =?  "
                    oCommand.Parameters.AddWithValue("?", _storereqDto.StoreCode)
                End If

                oCommand.CommandText = sBuilder
                ' ExecuteScalar takes the first column of the first row. NVL keeps it from being
                ' DBNull. When no row exists, stopappro matches none of "N", "G" or "D".
                stopappro = CStr(oCommand.ExecuteScalar)
                ' The same command object is reused for the second query. Clearing here stops the
                ' outlet and store values from binding to its new placeholders.
                oCommand.Parameters.Clear()
            End If

            ' If StoreRqtTo was not "S", stopappro is still "". In that case no type filter is
            ' added, and any row found leads to False below.
            sBuilder = "SELECT NVL(IAC_STATUS,'N')  IAC_STATUS,IAC_TYPE  FROM  INTENTAUTH WHERE "
            sBuilder &= "   SRC_SLNO=?"
            oCommand.Parameters.AddWithValue("?", _storereqDto.StoreReqSlno)
            '''changed on 12may2016 for MultiHospital clinic CHPL-158
            If GetHospitalSettings().CentralHospital Then
                sBuilder += " AND  INTENTAUTH.IAC_MHCODE = ? "
                ' The hospital filter in central mode is bound after the serial number, matching
                ' the placeholder order. It also depends on session key "HoCode" being set.
                oCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            '''upto here for MultiHospital clinic CHPL-158 dt 12may2016
            If stopappro = "G" Then
                sBuilder &= " AND IAC_TYPE ='G' "
            End If
            If stopappro = "D" Then
                sBuilder &= " AND IAC_TYPE ='D' "
            End If

            oCommand.CommandText = sBuilder
            Using orc As OleDbDataReader = oCommand.ExecuteReader
                oTable.Load(orc)
            End Using

            ' IAC_STATUS is NVL-mapped to 'N', so null statuses count here. For example, a setting
            ' of "G" with one type-G row of status 'Y' gives False, while no rows at all gives
            ' True.
            If oTable.Select("IAC_STATUS = 'N'").Count > 0 Or oTable.Select("IAC_STATUS = 'Y'").Count > 0 Then

                If stopappro = "N" Then
                    iCheckApproval = True
                Else
                    iCheckApproval = False
                End If
            Else
                iCheckApproval = True
            End If
            Return iCheckApproval
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
         System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

End Class
