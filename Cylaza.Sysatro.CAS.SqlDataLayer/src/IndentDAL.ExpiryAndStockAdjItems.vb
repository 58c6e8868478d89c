' Runs read-only pharmacy stock and request queries for the indent screens: expiring batches,
' items below minimum or above maximum stock, an outlet's expiry-alert day count, item lookups for
' stock adjustment, a store or pharmacy name, and the item lines of one request. Each method opens
' its own OleDb connection from AppSettings, builds Oracle SQL by concatenating inputs with single
' quotes doubled, and loads the reader into a DataTable. Any exception is logged through
' SaveTextToFile and turned into Nothing, or 0 for the day count. The Finally block disposes the
' command and connection on both paths. In central-hospital mode, queries that take an mh_code add
' a hospital filter. The two stock-adjustment lookups read the outlet from the session item
' "IndentOutletcode" rather than from a parameter.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IndentDAL

    ''' <summary>
    ''' TabType "" or "E" lists stock batches expiring between today and expdays days ahead. "M"
    ''' lists items whose quantity on hand is below their minimum, and "O" lists items above their
    ''' maximum. Any other TabType leaves CommandText empty, so ExecuteReader throws and the caller
    ''' gets Nothing.
    ''' </summary>
    Public Function getExpiryList(ByVal ou_code As String, ByVal mh_code As String, ByVal expdays As Integer, Optional ByVal TabType As String = "") As DataTable

        Dim dt As DataTable
        Dim dr As OleDbDataReader
        dt = New DataTable
        Dim trans As OleDbTransaction
        Dim aSettings As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand()
        Try
            con.ConnectionString = aSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            trans = con.BeginTransaction
            cmd.Transaction = trans
            Dim sSQL As String
            ' The Optional default of "" means a call that omits TabType gets the expiry list.
            If TabType = "" Or TabType = "E" Then
                sSQL = " SELECT ROW_NUMBER () OVER (ORDER BY MEDDESC.ITC_DESC) SL, "
                sSQL = sSQL & "       MEDDESC.ITC_ALIAS ALIAS, "
                sSQL = sSQL & "       INITCAP (MEDDESC.ITC_DESC) ITC_DESC, "
                sSQL = sSQL & "       TO_NUMBER (PHAMEDSTOCK.ITN_QTY) QTY, "
                sSQL = sSQL & "       ROUND(PHAMEDSTOCK.ITN_PRATE,2) PRATE, "
                sSQL = sSQL & "       TRUNC(ITD_EXPDATE) EXPDATE, "
                sSQL = sSQL & "       UPPER(ITC_BATCHNO) BATCH, "
                sSQL = sSQL & "       ITN_LOOSE LOOSE, "
                ' DAYS counts whole days left, so a batch expiring three days from today gives 3
                ' and one expiring today gives 0. NVL shows a null high-risk flag as 'N'.
                sSQL = sSQL & "       MEDDESC.IT_CODE ITCODE,INITCAP (MEDCATEGORY.MCC_DESC) MCC_DESC,(MEDCATEGORY.MC_CODE) MCCODE,NVL(ITC_HIGHRISK,'N') HIGHRISK,TRUNC(ITD_EXPDATE) - TRUNC(SYSDATE) DAYS "
                sSQL = sSQL & "  FROM PHAMEDSTOCK,MEDDESC,MEDCATEGORY "
                sSQL = sSQL & " WHERE PHAMEDSTOCK.IT_CODE = MEDDESC.IT_CODE "
                sSQL = sSQL & " AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
                ' Trim runs before the quotes are doubled, so " O'B " becomes 'O''B'. A Nothing
                ' ou_code throws on Trim, and the method returns Nothing.
                sSQL = sSQL & " AND PHAMEDSTOCK.OU_CODE='" & ou_code.Trim.ToString.Replace("'", "''") & "'   "
                ' Only central-hospital mode filters by mh_code. Otherwise mh_code is ignored and
                ' may be anything.
                If GetHospitalSettings.CentralHospital Then
                    sSQL = sSQL & " AND PHAMEDSTOCK.PHC_MHCODE='" & mh_code.Trim.ToString.Replace("'", "''") & "'   "
                End If
                ' expdays is an Integer, so it goes into the text as plain digits and NVL never
                ' sees a null. With expdays 30 the upper bound is midnight at the start of the
                ' thirtieth day ahead. A negative expdays puts that bound before today's lower
                ' bound, so no rows match.
                sSQL = sSQL & " AND PHAMEDSTOCK.ITD_EXPDATE <= trunc(SYSDATE + NVL(" & expdays & ", 0)) "
                ' This lower bound drops batches that have already expired; the list holds only
                ' stock still inside the alert window.
                sSQL = sSQL & " AND PHAMEDSTOCK.ITD_EXPDATE >= trunc(SYSDATE)  "
                sSQL = sSQL & " ORDER BY ITC_DESC "
                cmd.CommandText = sSQL
            ElseIf TabType = "M" Then
                sSQL = " SELECT MEDDESC.ITC_DESC, "
                sSQL = sSQL & "  PHAMEDDETL.ITN_QOH, "
                sSQL = sSQL & "  PHAMEDDETL.ITN_MINQTY "
                sSQL = sSQL & " FROM PHAMEDDETL, "
                sSQL = sSQL & "  MEDDESC "
                sSQL = sSQL & " WHERE PHAMEDDETL.IT_CODE  = MEDDESC.IT_CODE "
                ' The comparison is strict, so an item whose quantity on hand equals its minimum
                ' is not listed. The highest quantities on hand come first.
                sSQL = sSQL & " AND PHAMEDDETL.ITN_QOH    < PHAMEDDETL.ITN_MINQTY "
                sSQL = sSQL & " AND PHAMEDDETL.OU_CODE    ='" & ou_code.Trim.ToString.Replace("'", "''") & "'   "
                If GetHospitalSettings.CentralHospital Then
                    sSQL = sSQL & " AND PHAMEDDETL.PHC_MHCODE = '" & mh_code.Trim.ToString.Replace("'", "''") & "'   "
                End If
                sSQL = sSQL & " ORDER BY PHAMEDDETL.ITN_QOH DESC"
                cmd.CommandText = sSQL
            ElseIf TabType = "O" Then
                sSQL = " SELECT MEDDESC.ITC_DESC, "
                sSQL = sSQL & "  PHAMEDDETL.ITN_QOH, "
                sSQL = sSQL & "  PHAMEDDETL.ITN_MAXQTY "
                sSQL = sSQL & " FROM PHAMEDDETL, "
                sSQL = sSQL & "  MEDDESC "
                sSQL = sSQL & " WHERE PHAMEDDETL.IT_CODE  = MEDDESC.IT_CODE "
                ' This is also strict, so stock exactly at ITN_MAXQTY is not listed as
                ' overstocked.
                sSQL = sSQL & "  AND PHAMEDDETL.ITN_QOH    > PHAMEDDETL.ITN_MAXQTY "
                sSQL = sSQL & "  AND PHAMEDDETL.OU_CODE    ='" & ou_code.Trim.ToString.Replace("'", "''") & "'   "
                If GetHospitalSettings.CentralHospital Then
                    sSQL = sSQL & "  AND PHAMEDDETL.PHC_MHCODE = '" & mh_code.Trim.ToString.Replace("'", "''") & "'   "
                End If
                sSQL = sSQL & "  ORDER BY PHAMEDDETL.ITN_QOH DESC"
                cmd.CommandText = sSQL
            End If

            ' Load reads every row, and the Using block then disposes the reader before the
            ' connection is closed.
            dr = cmd.ExecuteReader
            Using dr
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            aSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' trans stays Nothing when the failure happens before BeginTransaction, for example
            ' while opening the connection. The guard keeps the Catch block from throwing a second
            ' exception.
            If trans IsNot Nothing Then trans.Rollback()
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns OUTLET.OUN_EXPALERTDAYS for the outlet, with a null value read as 0. The result
    ''' suits the expdays argument of getExpiryList. A 0 can mean no setting, an unknown outlet or a
    ''' logged failure; the caller cannot tell these apart.
    ''' </summary>
    Public Function getExpiryDays(ByVal ou_code As String) As Integer
        Dim dt As DataTable
        dt = New DataTable
        Dim trans As OleDbTransaction
        Dim aSettings As New AppSettings
        Dim con As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim iExp As Integer = 0
        Try
            con.ConnectionString = aSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            trans = con.BeginTransaction
            cmd.Transaction = trans
            Dim sSQL As String = "SELECT NVL(OUN_EXPALERTDAYS,0)  FROM OUTLET WHERE OU_CODE='" & ou_code.Trim.ToString.Replace("'", "''") & "'"
            cmd.CommandText = sSQL
            ' With no matching outlet ExecuteScalar returns Nothing, and CInt(Nothing) gives 0.
            iExp = CInt(cmd.ExecuteScalar)
            con.Close()
            Return iExp
        Catch ex As Exception
            aSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If trans IsNot Nothing Then trans.Rollback()
            Return 0
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' To get Item alias from meddesc for Stock Adjustment Form Display  
    ''' this is used for auto extender
    ''' </summary>
    Public Function StockAdjGetItemALias(Optional ByVal sWord As String = "") As DataTable
        ' This reads HttpContext.Current.Session, so it works only inside a web request that has a
        ' session. The join with phamedstock yields one row per stock row, so an item held in
        ' several batches comes back several times; unlike StockAdjGetItemDesc there is no GROUP
        ' BY.
        Dim aSettings As New AppSettings
        Dim dt As DataTable
        Dim dr As OleDbDataReader
        Dim con As OleDbConnection
        con = New OleDbConnection
        Dim cmd As OleDbCommand
        cmd = New OleDbCommand
        dt = New DataTable
        Dim sSQL As String = ""
        Dim strwhere As String = ""
        Try
            con.ConnectionString = aSettings.GetConnectionString()
            con.Open()
            sClinicalUser = aSettings.GetClinicalUser()
            cmd.Connection = con
            sSQL &= "SELECT meddesc.it_code, INITCAP (meddesc.itc_desc) itc_desc  , meddesc.itc_alias"
            sSQL &= "  FROM meddesc, phamedstock "
            sSQL &= " WHERE meddesc.it_code = phamedstock.it_code AND phamedstock.ou_code = '" & Replace(CStr(HttpContext.Current.Session("IndentOutletcode")), "'", "''") & "' "
            If sWord <> "" Then
                ' The match is case-insensitive and can occur anywhere in the alias, so sWord
                ' "par" becomes '%PAR%'. An empty sWord returns every stocked item of the outlet.
                sSQL &= " and UPPER(meddesc.itc_alias)  like '%" & sWord.ToUpper.Replace("'", "''") & "%'"
            End If
            cmd.CommandText = sSQL
            dr = cmd.ExecuteReader
            Using dr
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            aSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' To get store name
    ''' </summary>
    Public Function GetStore(ByVal St_code As String, ByVal type As String) As DataTable
        ' type "P" reads the pharmacy name for the code and "S" reads the store description. Any
        ' other type leaves sSQL empty, the execute fails and the caller gets Nothing. An unknown
        ' code gives an empty table.
        Dim aSettings As New AppSettings
        Dim dt As DataTable
        Dim dr As OleDbDataReader
        Dim con As OleDbConnection
        con = New OleDbConnection
        Dim cmd As OleDbCommand
        cmd = New OleDbCommand
        dt = New DataTable
        Dim sSQL As String = ""
        Dim strwhere As String = ""
        Try
            con.ConnectionString = aSettings.GetConnectionString()
            con.Open()
            sClinicalUser = aSettings.GetClinicalUser()
            cmd.Connection = con
            If type = "P" Then
                sSQL = "select  initcap(phc_name) phc_name from pharmacy where ph_code = '" & Replace(St_code, "'", "''") & "' "
            End If
            If type = "S" Then
                sSQL = "select  initcap(stc_desc) stc_desc from store where st_code = '" & Replace(St_code, "'", "''") & "' "
            End If
            cmd.CommandText = sSQL
            dr = cmd.ExecuteReader
            Using dr
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            aSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' To get Item Description from meddesc for Stock Adjustment Form Display  
    ''' this is used for auto extender
    ''' </summary>
    Public Function StockAdjGetItemDesc(ByVal typeval As String, Optional ByVal sWord As String = "") As DataTable
        ' typeval "D" searches and sorts by description, and "C" by alias. With any other typeval
        ' sWord is ignored and the rows come back with no ORDER BY.
        Dim aSettings As New AppSettings
        Dim dt As DataTable
        Dim dr As OleDbDataReader
        Dim con As OleDbConnection
        con = New OleDbConnection
        Dim cmd As OleDbCommand
        cmd = New OleDbCommand
        dt = New DataTable
        Dim sSQL As String = ""
        Dim strwhere As String = ""
        Try
            con.ConnectionString = aSettings.GetConnectionString()
            con.Open()
            sClinicalUser = aSettings.GetClinicalUser()
            cmd.Connection = con
            sSQL = "SELECT meddesc.it_code, initcap( itc_desc) itc_desc,meddesc.itc_alias "
            sSQL &= "  FROM meddesc, phamedstock "
            sSQL &= " WHERE meddesc.it_code = phamedstock.it_code AND phamedstock.ou_code = '" & Replace(CStr(HttpContext.Current.Session("IndentOutletcode")), "'", "''") & "' "
            'For ItemDesc
            If sWord <> "" Then
                If (typeval = "D") Then
                    sSQL &= " and UPPER(meddesc.itc_desc) like '%" & sWord.ToUpper.Replace("'", "''") & "%' "
                End If
                If (typeval = "C") Then
                    sSQL &= " and UPPER(meddesc.itc_alias) like '%" & sWord.ToUpper.Replace("'", "''") & "%' "
                End If
            End If
            ' GROUP BY collapses the duplicate rows produced by the phamedstock join, so each
            ' stocked item appears once.
            sSQL &= "  group by meddesc.it_code , itc_desc , itc_alias"
            If (typeval = "D") Then
                sSQL &= " order by itc_desc  "
            End If
            If (typeval = "C") Then
                sSQL &= " order by itc_alias   "
            End If
            cmd.CommandText = sSQL
            dr = cmd.ExecuteReader
            Using dr
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            aSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' this is for check the item exists for search
    ''' </summary>
    Public Function ItemCheck(ByVal SrcSlno As String, ByVal MhCode As String, ByVal Src_ReqTo As String, ByVal St_Code As String) As DataTable
        ' Returns the item lines of request SrcSlno. With Src_ReqTo "S" the stock on hand comes
        ' from the requesting store's pstmeddetl rows. With "P" it comes from the PHAMEDDETL rows
        ' of the outlet that owns pharmacy St_Code.
        Dim aSettings As New AppSettings
        Dim dt As DataTable
        Dim dr As OleDbDataReader
        Dim con As OleDbConnection
        con = New OleDbConnection
        Dim cmd As OleDbCommand
        cmd = New OleDbCommand
        Dim sSQL As String = ""
        Dim sWhere As String
        dt = New DataTable
        Try
            con.ConnectionString = aSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' sWhere starts as Nothing, and Nothing & " and" gives " and", so central mode builds
            ' " and strmedmast.SRC_MHCODE='...'". In the other mode sWhere is empty and adds
            ' nothing.
            If GetHospitalSettings.CentralHospital Then
                sWhere = sWhere & " and"
                sWhere = sWhere + "  strmedmast.SRC_MHCODE='" & Replace(MhCode, "'", "''") & "'"
            Else
                sWhere = ""
            End If
            If Src_ReqTo = "S" Then
                ' Store lines with a nonzero SRN_CANQTY are excluded and numbered by item
                ' description. Each status flag is the string 'True' or 'False', decided by
                ' SRD_DEPAUTH, with null read as 'N'.
                sSQL = " SELECT ROW_NUMBER( ) OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC) SRLNO, " & _
                           " STRMEDDETL.SRC_SLNO,STRMEDDETL.SR_NO,STRMEDDETL.IT_CODE,STRMEDDETL.SRN_QOH,STRMEDDETL.SRN_QTY,STRMEDDETL.SRN_REMARK , " & _
                           " MEDCATEGORY.MCC_DESC, MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS,MEDDESC.IT_CODE,  pstmeddetl.ITN_QOH, uom.UNC_ALIAS,  Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'Y','True','False') Approved, " & _
                           " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'P','True','False') Pending, " & _
                           " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'R','True','False') Rejected, " & _
                           " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'D','True','False') Deffered ,STRMEDDETL.SRD_DEPAUTH ,STRMEDMAST.SRC_CANCEL  " & _
                           " FROM strmedmast, STRMEDDETL, MEDDESC, MEDCATEGORY, pstmeddetl, uom " & _
                           " WHERE strmedmast.SRC_SLNO = strmeddetl.SRC_SLNO " & _
                           " and uom.UN_CODE=meddesc.UN_CODE " & _
                           " and STRMEDDETL.IT_CODE= MEDDESC.IT_CODE " & _
                           " and MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE " & _
                           " and STRMEDDETL.IT_CODE=pstmeddetl.IT_CODE " & sWhere & _
                           "  and pstmeddetl.ST_CODE(+) =strmedmast.ST_CODE " & _
                           "   AND STRMEDDETL.SRC_SLNO ='" & Replace(SrcSlno, "'", "''") & "' " & _
                           " and Nvl(STRMEDDETL.SRN_CANQTY,0)= 0   order by MEDDESC.ITC_DESC "
            End If

            If Src_ReqTo = "P" Then
                ' Pharmacy lines keep the request's own line order through Srn_order. A null
                ' line-level src_cancel is returned as 'N'. Tying pharmacy.ou_code to
                ' PHAMEDDETL.ou_code limits the stock figures to that pharmacy's outlet.
                sSQL = "SELECT ROW_NUMBER( ) OVER (PARTITION BY 1 ORDER BY STRMEDDETL.Srn_order) SRLNO, " & _
                       " STRMEDDETL.SRC_SLNO,STRMEDDETL.SR_NO,STRMEDDETL.IT_CODE,STRMEDDETL.SRN_QOH,STRMEDDETL.SRN_QTY,STRMEDDETL.SRN_REMARK, " & _
                       " MEDCATEGORY.MCC_DESC,MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS,MEDDESC.IT_CODE,PHAMEDDETL.ITN_QOH, uom.UNC_ALIAS, " & _
                       " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'Y','True','False') Approved, " & _
                       " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'P','True','False') Pending, " & _
                       " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'R','True','False') Rejected, " & _
                       " Decode(Nvl(STRMEDDETL.Srd_Depauth,'N'),'D','True','False') Deffered ,STRMEDDETL.SRD_DEPAUTH, nvl(STRMEDDETL.src_cancel,'N')  src_cancel " & _
                       " FROM strmedmast, STRMEDDETL, MEDDESC, MEDCATEGORY, pharmacy, PHAMEDDETL, " & _
                       " uom WHERE(strmedmast.SRC_SLNO = strmeddetl.SRC_SLNO And uom.UN_CODE = meddesc.UN_CODE) and STRMEDDETL.IT_CODE= MEDDESC.IT_CODE and MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE " & _
                       " AND STRMEDDETL.IT_CODE=PHAMEDDETL.IT_CODE(+) AND pharmacy.ph_code = '" & Replace(St_Code, "'", "''") & "' " & _
                       " AND pharmacy.ou_code = PHAMEDDETL.ou_code " & sWhere & _
                       "  AND STRMEDDETL.SRC_SLNO ='" & Replace(SrcSlno, "'", "''") & "' " & _
                       " order by STRMEDDETL.Srn_order "
            End If
            ' An Src_ReqTo other than "S" or "P" leaves sSQL empty, so ExecuteReader throws and
            ' the caller gets Nothing.
            cmd.CommandText = sSQL
            dr = cmd.ExecuteReader
            Using dr
                dt.Load(dr)
            End Using
            ' This returns without calling Close. The Dispose in Finally still releases the
            ' connection.
            Return dt
        Catch ex As Exception
            aSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

End Class
