' Reads and updates drug request records in an Oracle database over OLE DB. GetMedBillList lists
' bills whose PATDRGREQMST request has DRC_ACCEPT = 'N', or with "MEDDEL" those accepted but not
' yet issued. SaveAcceptance sets the accept flag, moving requests from the first list to the
' second, and SaveDelivery sets the issued flag, removing them from it. GetMedDetl gives the line
' items of one bill, and GetResults builds a filtered report of request items with a derived
' status. Each method opens its own connection, reads session values from the current HTTP
' context, and logs failures through AppSettings.SaveTextToFile instead of throwing.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext
Imports System.Collections.Generic

Public Class NSMedicineAcceptDAL
    ''' <summary>
    ''' Set by GetResults from AppSettings.GetClinicalUser on each call, so the instance keeps
    ''' whatever value the last call read.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' Returns one row per request and bill pair (joined on BMC_SLNO), ordered by bill date, or
    ''' Nothing on any failure. An empty PatientNo skips the patient filter, and a _fromdate left at
    ''' its default Date value skips the date range.
    ''' </summary>
    Public Function GetMedBillList(ByVal _Oucode As String, ByVal _fromdate As Date, ByVal _todate As Date, Optional _Callfrom As String = "", Optional ByVal PatientNo As String = "") As DataTable
        Dim objAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim cn As New OleDbConnection()
        Dim sql As String
        Dim dt As New DataTable()
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()

            cmd.Connection = cn

            sql = " SELECT PBILLMAST.BMC_SLNO, "
            sql += "       PATDRGREQMST.DRD_DATE, "
            sql += "       PATDRGREQMST.PH_CODE, "
            sql += "       PATDRGREQMST.DR_SLNO, "
            sql += "       PBILLMAST.BM_NO, "
            sql += "       PBILLMAST.BMD_DATE, "
            sql += "       PBILLMAST.PT_NO, "
            ' INSTR returns 0 when the alias has no dot, so DECODE appends one: "Mr" becomes "Mr."
            ' and "Mr." is left alone. The alias is joined straight onto the patient name, and
            ' INITCAP capitalises each word.
            sql += "       INITCAP (DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias)|| HOC_PTNAME) HOC_PTNAME, "
            sql += "       PHC_NAME "
            sql += "  FROM PBILLMAST, PATDRGREQMST, PHARMACY, SALUTATION "
            sql += " WHERE     PATDRGREQMST.BMC_SLNO = PBILLMAST.BMC_SLNO "
            sql += "       AND PATDRGREQMST.PH_CODE = PHARMACY.PH_CODE "
            ' The (+) makes SALUTATION an outer join, so a bill whose SA_CODE has no salutation
            ' row is still listed.
            sql += "       AND PBILLMAST.SA_CODE = SALUTATION.SA_CODE(+) "

            ' "MEDDEL" selects requests that were accepted but not issued, which is the state
            ' SaveAcceptance produces and SaveDelivery ends. Any other value selects requests that
            ' are not yet accepted.
            If _Callfrom = "MEDDEL" Then
                sql += "   AND PATDRGREQMST.DRC_ACCEPT = 'Y'  "
                sql += "   AND PATDRGREQMST.DRC_ISSUED = 'N'  "
            Else
                sql += "       AND PATDRGREQMST.DRC_ACCEPT = 'N' "
            End If

            sql += "       AND PBILLMAST.BMC_cancel = 'N' "
            sql += "       AND PATDRGREQMST.OU_CODE = ? "
            ' OLE DB binds ? marks by position, so this parameter must be added before the
            ' optional PtNo one because its ? comes first in the text. The If turns Nothing into
            ' an empty string.
            cmd.Parameters.AddWithValue("@OuCode", If(_Oucode, String.Empty))
            If PatientNo.Length > 0 Then
                sql += " AND PBILLMAST.PT_NO = ? "
                cmd.Parameters.AddWithValue("@PtNo", PatientNo)
            End If

            ' The date range is written into the SQL text, not bound, so it adds no ? and does not
            ' shift parameter order. The invariant dd/MM/yyyy format matches the to_date mask.
            ' When from and to are the same day, the range runs from 00:00:00 to 23:59:59 of that
            ' day. _todate is used only when _fromdate is set.
            If _fromdate > DateTime.MinValue Then
                sql += "       AND PBILLMAST.BMD_DATE BETWEEN to_date('" + _fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" + _todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If
            sql += "       order by PBILLMAST.BMD_DATE  "
            cmd.CommandText = sql

            ' Load reads every row into dt, and the Using closes the reader before the connection
            ' is closed.
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using

            cn.Close()

            Return dt
        Catch ex As Exception
            ' Logs the class and method name, the message and the request RawUrl, which depends on
            ' HttpContext.Current being present.
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers get Nothing, not an empty table, and must check for it.
            Return Nothing
        Finally
            ' The Finally runs on success and on failure, so the command and connection are
            ' released either way.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the line items of one bill, keyed by the BMC_SLNO value that GetMedBillList returns,
    ''' sorted by item description. The inner joins drop any item that lacks a MEDDESC or
    ''' MEDCATEGORY row. Returns Nothing on failure.
    ''' </summary>
    Public Function GetMedDetl(ByVal _BillNo As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim cn As New OleDbConnection()
        Dim sql As String
        Dim dt As New DataTable()
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()

            cmd.Connection = cn

            sql = "  SELECT MEDDESC.ITC_DESC, "
            sql += "         MEDCATEGORY.MCC_ALIAS, "
            sql += "         PBILLDETL.ITC_BATCHNO, "
            sql += "         PBILLDETL.ITD_EXPDATE, "
            sql += "         PBILLDETL.BDN_QTY, "
            sql += "         PBILLDETL.BDN_LOOSE,"
            sql += "         PBILLDETL.ITN_MRP "
            sql += "    FROM PBILLDETL, MEDDESC, MEDCATEGORY "
            sql += "   WHERE MEDDESC.IT_CODE = PBILLDETL.IT_CODE "
            sql += "         AND MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
            sql += "         AND PBILLDETL.BMC_SLNO = ? "
            cmd.Parameters.AddWithValue("@BmcSlno", If(_BillNo, String.Empty))
            sql += "ORDER BY MEDDESC.ITC_DESC "

            cmd.CommandText = sql

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using

            cn.Close()

            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks each listed request as accepted and stamps it with the session user and the database
    ''' sysdate. No transaction wraps the loop, so if one update fails, earlier rows stay updated
    ''' and the result is False. An empty list returns True without touching the database. A DR_SLNO
    ''' that matches no row updates nothing and still counts as success, because the ExecuteNonQuery
    ''' result is ignored.
    ''' </summary>
    Public Function SaveAcceptance(ByVal _DrSlnoList As List(Of String)) As Boolean
        Dim objAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim cn As New OleDbConnection()
        Dim sql As String
        Dim dt As New DataTable()
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()

            cmd.Connection = cn

            For Each sDRSlno As String In _DrSlnoList

                ' The command is reused on each pass. Without Clear, the second pass would carry
                ' four parameters and positional binding would feed the old values into the ?
                ' marks.
                cmd.Parameters.Clear()
                sql = " UPDATE PATDRGREQMST "
                sql += "   SET DRC_ACCEPT = 'Y', "
                sql += "       DRC_ACCUSCODE = ?, "
                ' Parameters are added in ? order: user code, then DR_SLNO. Convert.ToString turns
                ' a missing session item into an empty string.
                cmd.Parameters.AddWithValue("@UsCode", Convert.ToString(Current.Session.Item("UserCode")))
                ' sysdate is the database server's clock, not the web server's.
                sql += "       DRD_ACCEPTDATE = sysdate "
                sql += " WHERE DR_SLNO = ? "
                cmd.Parameters.AddWithValue("@DrSlno", If(sDRSlno, String.Empty))

                cmd.CommandText = sql

                cmd.ExecuteNonQuery()
            Next

            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same loop as SaveAcceptance, but it sets DRC_ISSUED = 'Y' and the issuing user, with no date
    ''' stamp. The UPDATE does not check DRC_ACCEPT. After it runs, the request no longer appears in
    ''' the "MEDDEL" list of GetMedBillList.
    ''' </summary>
    Public Function SaveDelivery(ByVal _DrSlnoList As List(Of String)) As Boolean
        Dim objAppSettings As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim cn As New OleDbConnection()
        Dim sql As String
        Dim dt As New DataTable()
        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()

            cmd.Connection = cn

            For Each sDRSlno As String In _DrSlnoList

                cmd.Parameters.Clear()
                sql = " UPDATE PATDRGREQMST "
                sql += "   SET DRC_ISSUED = 'Y', "
                sql += "       DRC_ISSUSCODE = ? "
                cmd.Parameters.AddWithValue("@UsCode", Convert.ToString(Current.Session.Item("UserCode")))
                sql += " WHERE DR_SLNO = ? "
                cmd.Parameters.AddWithValue("@DrSlno", If(sDRSlno, String.Empty))

                cmd.CommandText = sql

                cmd.ExecuteNonQuery()
            Next

            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds a report of drug request items with a derived status, filtered by the optional
    ''' arguments. The inner query Requestdetl gives one row per request item, outer-joined to bill
    ''' links. The outer query adds bill detail, admission, bed, nurse station, item and user data.
    ''' Returns Nothing on failure.
    ''' </summary>
    Public Function GetResults(Optional ByVal PatientNo As String = "" _
                               , Optional ByVal PatientName As String = "" _
                               , Optional DateType As String = "" _
                               , Optional ByVal FromDate As Date = Nothing _
                               , Optional ByVal ToDate As Date = Nothing _
                               , Optional ByVal NurseStation As String = "" _
                               , Optional ByVal User As String = "" _
                               , Optional ByVal Status As Integer = 1) As DataTable

        Dim ObjAppSetting As New AppSettings()
        Dim Cn As New OleDbConnection()
        Dim Cmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim Sql As String = ""

        Try
            Cn.ConnectionString = ObjAppSetting.GetConnectionString()
            Cn.Open()
            sClinicalUser = ObjAppSetting.GetClinicalUser
            Cmd.Connection = Cn

            Sql = "Select Distinct Dr_Slno,Pbilldetl.Bmc_Slno,"

            ' The first matching WHEN wins. Requested 10, cancelled 4, sold 6 (loose all 0) fails
            ' the Cancelled test, then 10 = 6 + 4 gives 'Billed'. Requested 10 with nothing sold
            ' or cancelled gives 'Pending', and requested 10 with 3 sold gives 'Partially
            ' Pending'.
            Sql &= "Case When Nvl(Requestdetl.Drc_Cancel,'N') = 'C' Then 'Request Cancelled'"
            Sql &= "When Reqqty = Cancelqty And Reqloose = Cancelloose Then 'Cancelled' "
            Sql &= "When Reqqty = Saleqty + Cancelqty And Reqloose = Saleloose + Cancelloose Then 'Billed' "
            Sql &= "When Saleqty = 0 And Saleloose = 0 Then 'Pending' Else 'Partially Pending' End Result, "

            Sql &= "Initcap(Replace(Salutation.Sac_Alias,'.','') || '. ' || Ipadmiss.Ptc_Ptname) Ptc_Ptname, "
            Sql &= "Ipadmiss.Pt_No,Nvl(Ipadmiss.Ptc_Mobile,'') Ptc_Mobile,Ipadmiss.Ptc_Sex, "

            ' Each non-zero age part is appended with its unit. For example, 2 years, 0 months and
            ' 5 days gives "2Y 5D ".
            Sql &= "Decode(Nvl(Ipadmiss.Ptn_Yearage,0),0,'',Ipadmiss.Ptn_Yearage ||'Y ') || "
            Sql &= "Decode(Nvl(Ipadmiss.Ptn_Monthage,0),0,'',Ipadmiss.Ptn_Monthage || 'M ') || "
            Sql &= "Decode(Nvl(Ipadmiss.Ptn_Dayage,0),0,'',Ipadmiss.Ptn_Dayage ||'D ') As Ptage, "

            ' The dates are returned as display text, so Drd_Sortdate keeps the raw request date
            ' for ordering. Sorting the text would order by day of month.
            Sql &= "To_Char(Pbilldetl.Bmd_Date,'dd/MM/yyyy HH12:MI:SS AM') Bmd_Date, "
            Sql &= "To_Char(Requestdetl.Drd_Date,'dd/MM/yyyy HH12:MI:SS AM') Drd_Date, "
            Sql &= "Requestdetl.Drd_Date Drd_Sortdate, "

            Sql &= "Nurstation.Ou_Code,Nurstation.Ns_Code, Requestdetl.Us_Code, Pbilldetl.Bmc_Slno, "
            Sql &= "Meddesc.Itc_Desc, Meddesc.It_Code,Ipadmiss.Bd_Code, Bed.Ns_Code,Users.Usc_Name "

            Sql &= "From ( "

            Sql &= "Select Patdrgreqmst.Dr_Slno,Patdrgreqmst.Drd_Date,Patdrgreqdet.It_Code, "
            Sql &= "Nvl(Patdrgreqmst.Drc_Cancel,'N') Drc_Cancel,Nvl(Patdrgreqdet.Drc_Mark,'N') Drc_Mark, "
            ' MAX leaves each request item with at most one bill serial, even when it appears in
            ' several bill links. It is null when no bill link exists.
            Sql &= "Patdrgreqmst.Drc_Mhcode,Patdrgreqmst.Pt_No,Patdrgreqmst.Ip_No,Patdrgreqmst.Us_Code,Max(Patdrgbilldet.Bmc_Slno) Bmc_Slno,"

            Sql &= " Nvl(Patdrgreqdet.Drn_Qty,0) Reqqty, Nvl(Patdrgreqdet.Drn_Loose,0) Reqloose, "
            Sql &= "Nvl(Patdrgreqdet.Drn_Saleqty,0) Saleqty,Nvl(Patdrgreqdet.Drn_Cancelqty,0) Cancelqty, "
            Sql &= "Nvl(Patdrgreqdet.Drn_Saleloose,0) Saleloose,Nvl(Patdrgreqdet.Drn_Cancelloose,0) Cancelloose "

            Sql &= "From Patdrgreqmst,Patdrgreqdet,Patdrgbilldet "
            Sql &= "Where Patdrgreqmst.Dr_Slno = Patdrgreqdet.Dr_Slno "
            ' The (+) joins keep request items that have no matching bill link row.
            Sql &= "And Patdrgreqdet.Dr_Slno = Patdrgbilldet.Dr_Slno(+) "
            Sql &= "And Patdrgreqdet.It_Code = Patdrgbilldet.Drc_Salecode(+) "
            ' OLE DB binds ? placeholders by position, not by name. The AddWithValue calls
            ' here and below must stay in the same order as the ? marks in the text: HoCode1,
            ' PtNo1, HoCode2, PtNo2, then PtName, NsCode and UsCode when those filters are used.
            Sql &= "And Patdrgreqmst.Drc_Mhcode = ? "
            Cmd.Parameters.AddWithValue("@HoCode1", Convert.ToString(Current.Session.Item("hoCode")))
            ' With an empty PatientNo the pattern becomes '%%', which matches any non-null Pt_No.
            Sql &= "And Patdrgreqmst.Pt_No Like '%' || ? || '%' "
            Cmd.Parameters.AddWithValue("@PtNo1", If(PatientNo, String.Empty))

            ' Oracle needs every non-aggregated select expression here, including the same NVL
            ' forms, so this list must change whenever the inner select list does.
            Sql &= "Group By Patdrgreqmst.Dr_Slno,Patdrgreqmst.Drd_Date,Patdrgreqdet.It_Code, "
            Sql &= "Nvl(Patdrgreqmst.Drc_Cancel,'N'),Nvl(Patdrgreqdet.Drc_Mark,'N'), Patdrgreqmst.Drc_Mhcode, "
            Sql &= "Patdrgreqmst.Pt_No,Patdrgreqmst.Ip_No,Patdrgreqmst.Us_Code, Nvl(Patdrgreqdet.Drn_Qty,0), Nvl(Patdrgreqdet.Drn_Loose,0), "
            Sql &= "Nvl(Patdrgreqdet.Drn_Saleqty,0),Nvl(Patdrgreqdet.Drn_Cancelqty,0), Nvl(Patdrgreqdet.Drn_Saleloose,0), "
            Sql &= "Nvl(Patdrgreqdet.Drn_Cancelloose,0) ) Requestdetl,"

            Sql &= "Pbilldetl,Nurstation,Meddesc,Ipadmiss,Salutation,Bed,Users "

            ' The outer join to Pbilldetl keeps unbilled items, whose bill columns come back null.
            Sql &= "Where Requestdetl.Bmc_Slno = Pbilldetl.Bmc_Slno(+) "
            Sql &= "And Requestdetl.It_Code = Pbilldetl.It_Code(+) "
            Sql &= "And Ipadmiss.Sa_Code = Salutation.Sa_Code "
            Sql &= "And Ipadmiss.Bd_Code = Bed.Bd_Code "
            Sql &= "And Bed.Ns_Code = Nurstation.Ns_Code "
            Sql &= "And Requestdetl.Pt_No = Ipadmiss.Pt_No "
            Sql &= "And Requestdetl.Ip_No = Ipadmiss.Ip_No "
            Sql &= "And Meddesc.It_Code = Requestdetl.It_Code "
            Sql &= "And Requestdetl.Us_Code = Users.Us_Code "
            ' The hoCode and patient filters are applied again at the outer level, with a second
            ' copy of the same values.
            Sql &= "And Requestdetl.Drc_Mhcode = ? "
            Cmd.Parameters.AddWithValue("@HoCode2", Convert.ToString(Current.Session.Item("hoCode")))
            Sql &= "And Requestdetl.Pt_No Like '%' || ? || '%' "
            Cmd.Parameters.AddWithValue("@PtNo2", If(PatientNo, String.Empty))
            If Not String.IsNullOrEmpty(PatientName) Then
                ' UPPER on both sides makes the name match case-insensitive.
                Sql &= "And Upper(Ipadmiss.Ptc_Ptname) Like '%' || Upper(?) || '%' "
                Cmd.Parameters.AddWithValue("@PtName", PatientName)
            End If

            ' FromDate defaults to Date.MinValue, which skips this filter. DateType "Billed"
            ' filters on bill date and any other value on request date. With "Billed", unbilled
            ' rows have a null Bmd_Date and drop out.
            If FromDate > DateTime.MinValue Then
                If DateType = "Billed" Then
                    Sql &= "And Pbilldetl.Bmd_Date Between"
                Else
                    Sql &= "And Requestdetl.Drd_Date Between "
                End If

                Sql &= " To_Date ('" + FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  "
                Sql &= " And To_Date ('" + ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            End If

            ' Each optional filter adds its ? and its parameter together, so the parameter count
            ' always matches the ? count.
            If NurseStation.Length > 0 Then
                Sql &= " And Nurstation.Ns_Code Like '%' || ? || '%'"
                Cmd.Parameters.AddWithValue("@NsCode", NurseStation)
            End If
            If User.Length > 0 Then
                Sql &= " And Requestdetl.Us_Code Like '%' || ? || '%' "
                Cmd.Parameters.AddWithValue("@UsCode", User)
            End If

            ' The CASE is repeated because Oracle cannot use the Result select alias in the WHERE
            ' clause at the same level. The text must stay the same as the select-list CASE, or
            ' the filter and the Result column will disagree. Values 1 to 5 pick Pending,
            ' Partially Pending, Billed, Cancelled and Request Cancelled. Any other value adds no
            ' status filter.
            Select Case Status
                Case 1
                    Sql &= "And Case When Nvl(Requestdetl.Drc_Cancel,'N') = 'C' Then 'Request Cancelled'"
                    Sql &= "When Reqqty = Cancelqty And Reqloose = Cancelloose Then 'Cancelled' "
                    Sql &= "When Reqqty = Saleqty + Cancelqty And Reqloose = Saleloose + Cancelloose Then 'Billed' "
                    Sql &= "When Saleqty = 0 And Saleloose = 0 Then 'Pending' Else 'Partially Pending' End = 'Pending' "
                Case 2
                    Sql &= "And Case When Nvl(Requestdetl.Drc_Cancel,'N') = 'C' Then 'Request Cancelled'"
                    Sql &= "When Reqqty = Cancelqty And Reqloose = Cancelloose Then 'Cancelled' "
                    Sql &= "When Reqqty = Saleqty + Cancelqty And Reqloose = Saleloose + Cancelloose Then 'Billed' "
                    Sql &= "When Saleqty = 0 And Saleloose = 0 Then 'Pending' Else 'Partially Pending' End = 'Partially Pending' "
                Case 3
                    Sql &= "And Case When Nvl(Requestdetl.Drc_Cancel,'N') = 'C' Then 'Request Cancelled'"
                    Sql &= "When Reqqty = Cancelqty And Reqloose = Cancelloose Then 'Cancelled' "
                    Sql &= "When Reqqty = Saleqty + Cancelqty And Reqloose = Saleloose + Cancelloose Then 'Billed' "
                    Sql &= "When Saleqty = 0 And Saleloose = 0 Then 'Pending' Else 'Partially Pending' End = 'Billed' "
                Case 4
                    Sql &= "And Case When Nvl(Requestdetl.Drc_Cancel,'N') = 'C' Then 'Request Cancelled'"
                    Sql &= "When Reqqty = Cancelqty And Reqloose = Cancelloose Then 'Cancelled' "
                    Sql &= "When Reqqty = Saleqty + Cancelqty And Reqloose = Saleloose + Cancelloose Then 'Billed' "
                    Sql &= "When Saleqty = 0 And Saleloose = 0 Then 'Pending' Else 'Partially Pending' End = 'Cancelled' "
                Case 5
                    Sql &= "And Case When Nvl(Requestdetl.Drc_Cancel,'N') = 'C' Then 'Request Cancelled'"
                    Sql &= "When Reqqty = Cancelqty And Reqloose = Cancelloose Then 'Cancelled' "
                    Sql &= "When Reqqty = Saleqty + Cancelqty And Reqloose = Saleloose + Cancelloose Then 'Billed' "
                    Sql &= "When Saleqty = 0 And Saleloose = 0 Then 'Pending' Else 'Partially Pending' End = 'Request Cancelled' "
            End Select
            ' Newest request first, then by item description within a request date.
            Sql &= "Order By Drd_Sortdate Desc,Itc_Desc "

            Cmd.CommandText = Sql

            Using dr As OleDbDataReader = Cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Cn.Close()
            Return dt

        Catch ex As Exception
            ObjAppSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the other readers, callers must check for Nothing, not an empty table.
            Return Nothing
        Finally
            Cmd.Dispose()
            Cn.Dispose()
        End Try
    End Function

End Class
