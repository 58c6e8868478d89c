' Reads and cancels stock adjustment and department issue records for the outlet code held in the
' session under IndentOutletCode. It uses OleDb against SQL written with Oracle functions such as
' NVL, DECODE, TO_DATE and ROW_NUMBER. Each method opens its own connection from
' AppSettings.GetConnectionString and builds its SQL text piece by piece. It adds each positional
' ? parameter when that placeholder is appended, so the AddWithValue calls must follow the
' placeholder order in the final text. When GetHospitalSettings reports a central hospital, most
' queries also filter by a hospital code. On failure each method passes the exception and request
' URL to AppSettings.SaveTextToFile and returns Nothing or False, and Finally disposes the command
' and connection.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IndentDAL


    ''' <summary>
    ''' Returns adjustments for the session outlet dated from Fdate to Tdate, joined to item,
    ''' category and user names. ItAlias and ItDesc narrow the result by case-insensitive substring,
    ''' and Mode picks one of two row kinds by the physical stock columns.
    ''' </summary>
    Public Function GetStockAdjHistory(ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal ItAlias As String = "", Optional ByVal ItDesc As String = "", Optional ByVal Mode As String = "") As DataTable
        Dim DtTable As New DataTable
        Dim Appset As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim oledbConn As New OleDbConnection
        Dim sqlText As String = ""

        Try
            oledbConn.ConnectionString = Appset.GetConnectionString
            oledbConn.Open()

            Cmd.Connection = oledbConn

            ' PARTITION BY 1 puts every row in one partition, so slno runs 1, 2, 3 across the
            ' whole result, newest first, in step with the final ORDER BY.
            sqlText &= " select    row_number () over (partition by 1 order by STKADJPH.STD_DATE desc)     slno, "
            sqlText &= "       STKADJPH.ST_SLNO,nvl(STKADJPH.STC_CANCEL,'N') STC_CANCEL,NVL(STKADJPH.STN_PHYSICAL_STOCK,0) STN_PHYSICAL_STOCK,NVL(STKADJPH.STN_PHYSICAL_LSTOCK,0) STN_PHYSICAL_LSTOCK,NVL(STKADJPH.ITN_QTY,0) ITN_QTY,NVL(STKADJPH.ITN_LOOSE,0) ITN_LOOSE, "

            ' The date goes back as dd/mm/yyyy text, so callers receive a string column rather
            ' than a date.
            sqlText &= "      to_char( STKADJPH.STD_DATE, 'dd/mm/yyyy')STD_DATE, "
            sqlText &= "       INITCAP (meddesc.itc_desc) itc_desc ,INITCAP(STC_DESC) REMARKS, "
            ' DECODE turns ITC_TYPE E into Excess and S into Short; any other value becomes an
            ' empty string.
            sqlText &= " initcap(medcategory.mcc_desc) mcc_desc  ,  initcap(users.usc_name)usc_name,UPPER(itc_alias) ITC_ALIAS,DECODE(ITC_TYPE,'E','Excess','S','Short','') ITC_TYPE "
            sqlText &= "  FROM meddesc, STKADJPH , medcategory , users  "
            sqlText &= " WHERE STKADJPH.it_code = meddesc.it_code "
            ' Both dates are formatted with the invariant culture so day and month order does not
            ' depend on the server culture. The 00:00:00 and 23:59:59 bounds include both whole
            ' days, so equal Fdate and Tdate return that one day.
            sqlText &= " and STKADJPH.STD_DATE >=To_Date('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  "
            sqlText &= " and  STKADJPH.STD_DATE <=To_Date('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sqlText &= " and  medcategory.mc_code =  meddesc.mc_code "
            sqlText &= " and users.us_code =STKADJPH.us_code "

            ' This is always the first placeholder, and an empty string is bound when the session
            ' holds no outlet code.
            sqlText &= " AND STKADJPH.OU_CODE = ? "
            Cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("IndentOutletCode"), ""))

            If Me.GetHospitalSettings.CentralHospital Then
                ' Added only for a central hospital, so when present this placeholder sits between
                ' the outlet code and the optional alias and description placeholders.
                sqlText &= " AND STKADJPH.STC_MHCODE = ? "
                Cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
            End If

            If ItAlias.Trim.Length > 0 Then
                sqlText &= " AND UPPER(MEDDESC.ITC_ALIAS) LIKE ?  "
                ' The alias is trimmed, upper-cased and wrapped in %, so an ItAlias of "para"
                ' matches any alias containing PARA.
                Cmd.Parameters.AddWithValue("?", "%" & ItAlias.ToUpper.Trim & "%")
            End If

            If ItDesc.Trim.Length > 0 Then
                sqlText &= " AND UPPER(MEDDESC.ITC_DESC)  LIKE ?   "
                Cmd.Parameters.AddWithValue("?", "%" & ItDesc.ToUpper.Trim & "%")
            End If
            ' Any non-blank Mode keeps rows whose two physical stock columns are both null. A
            ' blank Mode keeps rows where both are set, so one call never mixes the two kinds.
            If Mode.Trim.Length > 0 Then
                sqlText &= " AND STN_PHYSICAL_STOCK IS NULL AND STN_PHYSICAL_LSTOCK IS NULL   "
            Else
                sqlText &= " AND STN_PHYSICAL_STOCK IS NOT NULL AND STN_PHYSICAL_LSTOCK IS NOT NULL   "
            End If
            sqlText &= " order by STKADJPH.STD_DATE DESC"

            ' Bind order here is outlet, then optional hospital code, alias and description,
            ' matching the ? order in sqlText.
            Cmd.CommandText = sqlText
            Using DtReader As OleDbDataReader = Cmd.ExecuteReader

                DtTable.Load(DtReader)

            End Using

            Return DtTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            ' Callers must tell this Nothing apart from an empty table, which means no matching
            ' rows.
            Return Nothing
        Finally
            ' Finally runs after the Return in Try as well, so the connection is released on
            ' success and on failure.
            Cmd.Dispose()
            oledbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Marks one adjustment as cancelled by setting STC_CANCEL to Y rather than deleting it. True
    ''' is returned after commit whatever number of rows the update touched, and False after a
    ''' logged failure.
    ''' </summary>
    Public Function CancelStkAdj(ByVal St_Slno As String) As Boolean

        Dim Cmd As New OleDbCommand
        Dim oledbConn As New OleDbConnection
        Dim oledbTrans As OleDbTransaction
        Dim Appset As New AppSettings
        Dim SqlTxt As String

        Try

            oledbConn.ConnectionString = Appset.GetConnectionString
            oledbConn.Open()

            Cmd.Connection = oledbConn
            ' The transaction is begun only after Open succeeds; if Open throws, oledbTrans is
            ' still Nothing and the rollback check below skips it.
            oledbTrans = oledbConn.BeginTransaction
            Cmd.Transaction = oledbTrans

            SqlTxt = " UPDATE STKADJPH SET  STC_CANCEL = 'Y' WHERE ST_SLNO = ?"
            ' A Nothing serial is bound as an empty string.
            Cmd.Parameters.AddWithValue("?", If(St_Slno, ""))

            Cmd.CommandText = SqlTxt
            Cmd.ExecuteNonQuery()

            oledbTrans.Commit()
            Return True

        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            If oledbTrans IsNot Nothing Then oledbTrans.Rollback()
            Return False
        Finally
            Cmd.Dispose()
            oledbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Get Department Issue Outlet List
    ''' </summary>
    ''' <returns> DataTable</returns>
    Public Function GetDeptIssueOutletList(Optional ByVal Clinic As String = "") As DataTable
        ' Lists active outlets (OUC_STATUS Y) other than the session's own outlet, sorted by
        ' description.
        Dim DtTabstock As New DataTable
        Dim Appset As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim oledbConn As New OleDbConnection
        Dim sqlText As String = ""

        Try

            oledbConn.ConnectionString = Appset.GetConnectionString
            oledbConn.Open()

            Cmd.Connection = oledbConn
            sqlText = "  SELECT   INITCAP(  OUTLET.OUC_DESC) OUC_DESC , "
            sqlText &= "    OUTLET.OU_CODE, "
            sqlText &= "    OUTLET.OUC_ALIAS, "
            sqlText &= "    OUTLET.OUC_STATUS, "
            sqlText &= "    OUTLET.OUC_STOCK, "
            ' A null outlet type comes back as O.
            sqlText &= "    NVL(OUTLET.OUC_TYPE,'O') OUC_TYPE "
            sqlText &= "    FROM OUTLET "
            sqlText &= "    WHERE (OUTLET.OUC_STATUS = 'Y') "
            ' A single value is bound to the list, so exactly one outlet code, the session's, is
            ' excluded.
            sqlText &= "    AND  OUTLET.OU_CODE NOT IN (?)"
            Cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("IndentOutletCode"), ""))

            ' The clinic filter needs both a central hospital and a non-empty Clinic; otherwise
            ' outlets from every hospital are listed.
            If Me.GetHospitalSettings.CentralHospital AndAlso Clinic.Length > 0 Then
                sqlText &= "  AND OUC_MHCODE=? "
                Cmd.Parameters.AddWithValue("?", Clinic)
            End If
            sqlText &= "  ORDER BY OUTLET.OUC_DESC ASC "

            Cmd.CommandText = sqlText
            Using DtReader As OleDbDataReader = Cmd.ExecuteReader
                DtTabstock.Load(DtReader)
            End Using

            Return DtTabstock
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            oledbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    '''Get Department Issue History
    ''' </summary>
    ''' <returns>DataTable</returns>
    Public Function GetDeptIssueHistory(ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal DocId As String = "", Optional ByVal searchClinic As String = "", Optional ByVal searchOutlet As String = "") As DataTable
        ' Returns issue headers raised by the session outlet between Fdate and Tdate. Each is
        ' joined to the receiving outlet, the issuing user and the destination hospital, with
        ' optional filters for document number, destination clinic and receiving outlet.
        Dim DtTable As New DataTable
        Dim Appset As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim oledbConn As New OleDbConnection
        Dim sqlText As String = ""

        Try
            oledbConn.ConnectionString = Appset.GetConnectionString
            oledbConn.Open()

            Cmd.Connection = oledbConn
            sqlText = " SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY DEPTISSUEMAST.IMD_DATE DESC) SLNO, "
            sqlText &= " IM_NO,IMC_SLNO,TO_CHAR (IMD_DATE,'dd/MM/yyyy') IMD_DATE  ,INITCAP( IMC_RECV) IMC_RECV, "
            ' CANCEL defaults to N when IMC_CANCEL is null, and SLNO numbers rows newest first
            ' across the whole result.
            sqlText &= " INITCAP(OUTLET.OUC_DESC) OUC_DESC ,INITCAP(USERS.USC_NAME) USC_NAME,INITCAP(MULTIHOSPITAL.MHC_DESC)MHC_DESC,NVL(DEPTISSUEMAST.IMC_CANCEL,'N') CANCEL "
            sqlText &= " FROM DEPTISSUEMAST,OUTLET,USERS,MULTIHOSPITAL "
            ' Same whole-day date bounds as the stock adjustment history.
            sqlText &= " WHERE DEPTISSUEMAST.IMD_DATE  >= TO_DATE('" & Fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss')"
            sqlText &= " AND DEPTISSUEMAST.IMD_DATE <= TO_DATE('" & Tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sqlText &= " AND DEPTISSUEMAST.OU_CODE= ?"
            Cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("IndentOutletCode"), ""))
            If Me.GetHospitalSettings.CentralHospital Then
                sqlText &= " AND DEPTISSUEMAST.IMC_MHCODE= ?"
                ' Unlike the stock adjustment query, a missing HoCode is bound as an empty string
                ' here.
                Cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            End If
            ' These are inner joins, so an issue drops out when its receiving outlet, user or
            ' destination hospital row is missing. The next line also drops it when that
            ' hospital's MHC_STATUS is not Y.
            sqlText &= " AND OUTLET.OU_CODE = DEPTISSUEMAST.IMC_OUCODE AND USERS.US_CODE = DEPTISSUEMAST.US_CODE AND MULTIHOSPITAL.MH_CODE  = DEPTISSUEMAST.IMC_DESTMHCODE "
            sqlText &= "AND MULTIHOSPITAL.MHC_STATUS='Y'"

            ' Each optional filter is added only for a non-empty argument and binds the trimmed
            ' value after the outlet and hospital parameters.
            If DocId <> "" Then
                sqlText &= " AND DEPTISSUEMAST.IM_NO= ?"
                Cmd.Parameters.AddWithValue("?", DocId.Trim)
            End If
            If searchClinic <> "" Then
                sqlText &= " AND DEPTISSUEMAST.IMC_DESTMHCODE= ?"
                Cmd.Parameters.AddWithValue("?", searchClinic.Trim)
            End If
            If searchOutlet <> "" Then
                sqlText &= " AND DEPTISSUEMAST.IMC_OUCODE= ?"
                Cmd.Parameters.AddWithValue("?", searchOutlet.Trim)
            End If


            Cmd.CommandText = sqlText
            Using DtReader As OleDbDataReader = Cmd.ExecuteReader

                DtTable.Load(DtReader)

            End Using

            Return DtTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            oledbConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the item lines of the single issue identified by Imc_slno. Each line pairs the
    ''' requested item with the item actually issued, plus batch, quantity, rate and amount columns
    ''' from the detail table.
    ''' </summary>
    Public Function GetDeptWiseIssueItemDetails(ByVal Imc_slno As String) As DataTable
        Dim DtTable As New DataTable
        Dim AppSet As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim SQLText As String = ""

        Try
            oledbConn.ConnectionString = AppSet.GetConnectionString
            oledbConn.Open()
            Cmd.Connection = oledbConn

            ' Slno and Itemslno are both numbered by requested item description in ascending
            ' order.
            SQLText = "Select Row_Number () Over (Partition By 1 Order By Reqmeddesc.Itc_Desc Asc) Slno,"
            SQLText &= "Row_Number() Over (Partition By 1 Order By Reqmeddesc.Itc_Desc Asc) As Itemslno,"
            SQLText &= "Reqmeddesc.It_Code,"
            SQLText &= "Deptissuedetl.Mcc_Batchrqd,"
            SQLText &= "Initcap(Reqmeddesc.Itc_Desc) Item,"
            SQLText &= "Issmeddesc.It_Code Issitcode,"
            SQLText &= "Initcap(Issmeddesc.Itc_Desc) Issitem,"
            SQLText &= "Deptissuedetl.Idn_Qty Issueqty,"
            SQLText &= "Deptissuedetl.Idn_Qty Itemqty,"
            SQLText &= "Deptissuedetl.Idn_Loose Looseqty,"
            SQLText &= "Deptissuedetl.Itc_Batchno Batch,"
            SQLText &= "Round(Deptissuedetl.Idn_Qoh,2) Qoh,"
            SQLText &= "Round(Deptissuedetl.Itn_Mrp ,2 ) Rate,"
            SQLText &= "Round(deptissuedetl.ITN_ORIGINALMRP ,2 ) itnOrgMrp,"
            SQLText &= "Deptissuedetl.Idn_Lqoh Qohloose,"
            SQLText &= "Deptissuedetl.Idn_Qty Itn_Qty,"
            SQLText &= "Deptissuedetl.Imd_Date,To_Char(Deptissuedetl.Imd_Date,'dd/MM/yyyy') Imddate,"
            SQLText &= "Deptissuedetl.Im_No,Deptissuedetl.Itd_Expdate,"
            ' These constant empty-string columns give the result these column names with blank
            ' values in every row.
            SQLText &= "'' Itemslno,'' Dbserialno,'' Medcode,"
            SQLText &= "'' Breakable ,'' Breakqty,'' Itnstrip,'' Itnpack,'' Doctype,"
            SQLText &= "'' Docno,'' Itcslno,'' Mrptype,'' Itnmrp,'' Mccode,'' Txcode,'' Cssd,"
            SQLText &= "Initcap(Ouc_Desc) Ouc_Desc,Deptissuemast.Imc_Recv,Deptissuedetl.Imc_Oucode,"
            ' The scalar subquery fetching the receiving outlet name holds the first ?, so
            ' Imc_slno is bound here and bound again for the main WHERE clause.
            SQLText &= "Deptissuedetl.It_Code Itemcode,(Select Initcap(Ouc_Desc)  Toutlet "
            SQLText &= "From Outlet,Deptissuemast Where Imc_Slno = ? "
            Cmd.Parameters.AddWithValue("?", If(Imc_slno, ""))
            SQLText &= "And Deptissuemast .Imc_Oucode = Outlet.Ou_Code) Toutlet,"
            SQLText &= "Nvl(Deptissuemast.Imc_Destmhcode,Deptissuemast.Imc_Mhcode) Imc_Destmhcode,"
            SQLText &= "(Select Initcap(Mhc_Desc) From Multihospital Where Mh_Code = Deptissuemast.Imc_Destmhcode) Toclinic,"
            SQLText &= "Nvl(Deptissuedetl.Idn_Amount,0) Itamount,"
            SQLText &= "Nvl(Deptissuemast.Imn_Amount,0) Itnamount,Deptissuedetl.Mcc_Batchrqd,Deptissuemast.Src_Slno "
            SQLText &= "From Deptissuedetl,Meddesc Reqmeddesc,Meddesc Issmeddesc,Outlet,Deptissuemast,Deptmedissuedetl "
            ' The requested item is the Deptmedissuedetl item code, or the detail row's own item
            ' code when that is null.
            SQLText &= "Where Reqmeddesc.It_Code = Nvl(Deptmedissuedetl.It_code,Deptissuedetl.It_Code) "
            ' (+) is Oracle outer join syntax, so Issitcode and Issitem are null when no
            ' substitute issue code is recorded.
            SQLText &= "And Issmeddesc.It_Code(+) = Deptmedissuedetl.Imc_Issitcode "
            SQLText &= "And Deptissuedetl.Imc_Slno = ? "
            Cmd.Parameters.AddWithValue("?", If(Imc_slno, ""))
            SQLText &= "And Outlet.Ou_Code = Deptissuedetl.Imc_Oucode "
            SQLText &= "And Deptissuemast.Imc_Slno = Deptissuedetl.Imc_Slno "
            SQLText &= "And Deptissuemast.Imc_Slno = Deptmedissuedetl.Imc_Slno "
            SQLText &= "And Deptissuedetl.Imc_Slno = Deptmedissuedetl.Imc_Slno "
            ' Each detail row is matched to the substitute issue code when one exists, otherwise
            ' to the requested code. This way substituted and unsubstituted lines both join once.
            SQLText &= "And Deptissuedetl.It_Code = Nvl(Deptmedissuedetl.Imc_Issitcode,Deptmedissuedetl.It_Code ) "

            If Me.GetHospitalSettings.CentralHospital Then
                SQLText &= "And Deptissuemast.Imc_Mhcode=? "
                Cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("Hocode"), ""))
            End If
            Cmd.CommandText = SQLText
            Using DBReader As OleDb.OleDbDataReader = Cmd.ExecuteReader
                DtTable.Load(DBReader)
            End Using
            Return DtTable
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & ": " & System.Reflection.MethodBase.GetCurrentMethod().Name & ",Exception: " & ex.Message & "Exception Path : " & HttpContext.Current.Request.RawUrl & "- " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            oledbConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Cancels one department issue and returns a mixed-type result. It gives "CANCELLED" if the
    ''' issue was already cancelled, "ISSUED" if any detail line has Idc_Mark Y, True after
    ''' cancelling, and False after a logged failure.
    ''' </summary>
    Public Function CancelDeptIssue(ByVal Imc_Slno As String) As Object
        Dim Cmd As New OleDbCommand
        Dim SqlTxt As String = ""
        Dim oledbConn As New OleDbConnection
        Dim oledbTrans As OleDb.OleDbTransaction
        Dim AppSet As New AppSettings
        Dim iCnt As Integer = 0
        Try

            oledbConn.ConnectionString = AppSet.GetConnectionString
            oledbConn.Open()

            Cmd.Connection = oledbConn
            oledbTrans = oledbConn.BeginTransaction
            Cmd.Transaction = oledbTrans
            ' One parameter is added once; every statement below has exactly one ?, so the same
            ' serial is reused for each CommandText.
            Cmd.Parameters.AddWithValue("?", If(Imc_Slno, ""))

            SqlTxt = "Select Count(*) From Deptissuemast Where Nvl(Imc_Cancel,'N') = 'Y' And Imc_Slno = ?  "
            Cmd.CommandText = SqlTxt
            iCnt = CInt(Cmd.ExecuteScalar())
            ' Returns before any update or commit when the master row is already flagged as
            ' cancelled.
            If iCnt > 0 Then Return "CANCELLED"

            SqlTxt = "Select Count(*) From Deptissuedetl Where Idc_Mark = 'Y' And Imc_Slno = ?  "
            Cmd.CommandText = SqlTxt
            iCnt = CInt(Cmd.ExecuteScalar())

            ' All three updates run in one transaction, so the master, detail and med-issue rows
            ' are flagged together or, after a failure, rolled back together.
            If iCnt = 0 Then
                SqlTxt = "Update Deptissuedetl Set Imc_Cancel = 'Y' Where Imc_Slno = ?  "
                Cmd.CommandText = SqlTxt
                Cmd.ExecuteNonQuery()

                ' Imd_Date is overwritten with Sysdate, so after cancellation GetDeptIssueHistory
                ' finds this issue under the cancellation day rather than its original date.
                SqlTxt = "Update Deptissuemast Set Imc_Cancel = 'Y',Imd_Date = Sysdate Where Imc_Slno = ?  "
                Cmd.CommandText = SqlTxt
                Cmd.ExecuteNonQuery()

                SqlTxt = "Update Deptmedissuedetl Set Imc_Cancel = 'Y' Where Imc_Slno = ?"
                Cmd.CommandText = SqlTxt
                Cmd.ExecuteNonQuery()


                oledbTrans.Commit()
                Return True
            Else
                Return "ISSUED"
            End If

        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            If oledbTrans IsNot Nothing Then oledbTrans.Rollback()
            Return False
        Finally
            Cmd.Dispose()
            oledbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls the database function gen_phadam_no with the session outlet code through DUAL and
    ''' returns its value as a string. Nothing is returned on any failure.
    ''' </summary>
    Public Function GetDamageMedDM_No() As String
        Dim AppSet As New AppSettings
        Dim oledbConn As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim DtTable As New DataTable
        Dim SqlText As String = ""

        Try
            oledbConn.ConnectionString = AppSet.GetConnectionString
            oledbConn.Open()

            Cmd.Connection = oledbConn

            SqlText = " select gen_phadam_no (?) from dual  "
            Cmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("IndentOutletCode"), ""))

            Cmd.CommandText = SqlText

            ' If the call yields no value, ToString raises on Nothing and the Catch returns
            ' Nothing.
            Return Cmd.ExecuteScalar.ToString


        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            oledbConn.Dispose()
        End Try
    End Function

End Class
