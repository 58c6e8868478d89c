' Runs read-only SQL queries (written with Oracle functions such as NVL, DECODE and TO_DATE) over
' OleDb for the indent module: reagent consumption totals, unexpired stock batches, a hospital's
' automatic consumption date, outlet stock with valuation, a patient's display name and a
' store-return status. Each method opens its own connection from AppSettings, builds SQL text with
' positional ? markers, and adds values in the order the markers appear. Results are loaded into a
' DataTable or read as a scalar. Some filters come from the web session and from hospital or
' outlet settings, so these methods expect to run inside an HTTP request. On an exception a method
' logs the method name, message and request URL through SaveTextToFile and returns Nothing, or
' False for the return-status check; the Finally block disposes the command and connection.
Imports System.Web
Imports System.Reflection
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Facility.Indent
Imports System.Globalization

Partial Public Class IndentDAL

#Region "Stock Lookup"

    ''' <summary>
    ''' Sums RCN_CONSUMPTION per reagent item over test results in the DTO's date range, optionally
    ''' limited to given product codes and BMC_SLNO values, and returns one row per IT_CODE and
    ''' ITC_DESC ordered by item code.
    ''' </summary>
    Public Function GetReAgentConspData(ByVal _ReAgConspDto As ReagentConsumptionDto) As DataTable
        Dim DataConnection As New AppSettings
        Dim DaCmd As New OleDb.OleDbCommand
        Dim DaCon As New OleDb.OleDbConnection
        Dim I As Integer = 0
        Dim K As Integer = 0
        Dim sFilterQuery As String = ""
        Dim sProCat As String = ""
        Dim sBmcSlno As String = ""
        Dim ReAgConTbl As New DataTable


        Try

            ' Builds the "?,?,..." marker list for the product-code IN clause while adding each
            ' value. These parameters are added before the BMC ones because OleDb binds by
            ' position and the PD_CODE clause comes first in the SQL. For example, codes {A,B} and
            ' BMC {X} give "PD_CODE IN (?,?)" and "BMC_SLNO IN (?)" bound as A, B, X.
            For I = 0 To _ReAgConspDto.ReAgConspProCat.Count - 1
                If (I = 0) Then
                    sProCat = "?"
                Else
                    sProCat = sProCat & ",?"
                End If
                DaCmd.Parameters.AddWithValue("?", Convert.ToString(_ReAgConspDto.ReAgConspProCat(I)))
            Next

            ' The same pattern for BMC_SLNO. An empty list leaves sBmcSlno empty, so the clause
            ' below is skipped and all BMC values are included.
            For K = 0 To _ReAgConspDto.ReAgConspBmcSlno.Count - 1
                If (K = 0) Then
                    sBmcSlno = "?"
                Else
                    sBmcSlno = sBmcSlno & ",?"
                End If
                DaCmd.Parameters.AddWithValue("?", Convert.ToString(_ReAgConspDto.ReAgConspBmcSlno(K)))
            Next

            DaCon.ConnectionString = DataConnection.GetConnectionString
            DaCon.Open()
            DaCmd.Connection = DaCon

            sFilterQuery = " SELECT  "
            sFilterQuery &= " REAGENTCONSUMPTIONSETTINGS.IT_CODE, "
            sFilterQuery &= " sum(RCN_CONSUMPTION) RCN_CONSUMPTION,ITC_DESC "
            sFilterQuery &= " FROM REAGENTCONSUMPTIONSETTINGS,PRODESCRIPTION,MEDDESC,TESTRESULT "
            sFilterQuery &= " WHERE   PRODESCRIPTION.PD_CODE=REAGENTCONSUMPTIONSETTINGS.PD_CODE "
            sFilterQuery &= " AND TESTRESULT.TSC_PDCODESUB=REAGENTCONSUMPTIONSETTINGS.PD_CODE "
            sFilterQuery &= " AND MEDDESC.IT_CODE=REAGENTCONSUMPTIONSETTINGS.IT_CODE "

            ' When no product codes are given, the IN clause is omitted and the result is not
            ' limited to particular products.
            If (sProCat.Length > 0) Then
                sFilterQuery &= "AND REAGENTCONSUMPTIONSETTINGS.PD_CODE IN (" & sProCat & ") "
            End If

            If (sBmcSlno.Length > 0) Then
                sFilterQuery &= "AND TESTRESULT.BMC_SLNO IN (" & sBmcSlno & ") "
            End If

            ' The dates are formatted into the SQL text with the invariant culture rather than
            ' bound as parameters, so they do not shift the positional parameter order. The range
            ' runs from 00:00:00 on the from-date to 23:59:59 on the to-date, which covers both
            ' end days in full.
            sFilterQuery &= "AND TSD_ENTDATE >= TO_DATE ('" & _ReAgConspDto.ReAgConspFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sFilterQuery &= "AND TSD_ENTDATE <= TO_DATE ('" & _ReAgConspDto.ReAgConspToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

            ' ITC_DESC must be in the GROUP BY because it is selected next to the SUM aggregate.
            sFilterQuery &= "GROUP BY REAGENTCONSUMPTIONSETTINGS.IT_CODE,ITC_DESC "
            sFilterQuery &= "ORDER BY REAGENTCONSUMPTIONSETTINGS.IT_CODE "

            DaCmd.CommandText = sFilterQuery
            Using DaRdr As OleDb.OleDbDataReader = DaCmd.ExecuteReader()

                ReAgConTbl.Load(DaRdr)

            End Using

            Return ReAgConTbl
        Catch ex As Exception
            DataConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            DaCmd.Dispose()
            DaCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists unexpired stock batches of an item that still have a positive quantity or loose count,
    ''' with supplier name and pack details, earliest expiry first.
    ''' </summary>
    Public Function GetReAgentConspItemDetails(ByVal ItCode As String, ByVal OuCode As String) As DataTable
        Dim DataConnection As New AppSettings
        Dim sFilterQuery As String = ""
        Dim ReAgConspTbl As New DataTable
        Dim DaCmd As New OleDb.OleDbCommand
        Dim DaCon As New OleDb.OleDbConnection

        Try
            DaCon.ConnectionString = DataConnection.GetConnectionString
            DaCon.Open()
            DaCmd.Connection = DaCon
            ' For ITN_STRIP and ITN_PACK, DECODE maps both NULL and 0 to 1, so callers can divide
            ' by these columns. Quantities are rounded to whole numbers and default to 0.
            sFilterQuery = " SELECT MEDDESC.ITC_DESC,SUPPLIER.SUC_NAME,ROUND(NVL(PHAMEDSTOCK.ITN_QTY,0),0) ITN_QTY,ROUND(NVL(PHAMEDSTOCK.ITN_LOOSE,0),0) ITN_LOOSE,  "
            sFilterQuery &= "PHAMEDSTOCK.IT_CODE,PHAMEDSTOCK.ITC_BATCHNO,TO_CHAR(PHAMEDSTOCK.ITD_EXPDATE,'dd/MM/yyyy') ITD_EXPDATE,PHAMEDSTOCK.ITC_DOCNO,PHAMEDSTOCK.ITC_DOCTYPE, "
            sFilterQuery &= "PHAMEDSTOCK.ITC_SLNO,PHAMEDSTOCK.ITC_PURTYPE,NVL(PHAMEDSTOCK.ITN_PRATE,0) ITN_PRATE,DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,1),0,1,NVL(PHAMEDSTOCK.ITN_STRIP,1)) ITN_STRIP,DECODE(NVL(PHAMEDSTOCK.ITN_PACK,1),0,1,NVL(PHAMEDSTOCK.ITN_PACK,1)) ITN_PACK,NVL(MEDDESC.ITC_BREAKABLE,'N')  ITC_BREAKABLE,NVL(MEDDESC.ITN_BREAKQTY,0) ITN_BREAKQTY "
            sFilterQuery &= "FROM PHAMEDSTOCK,MEDDESC,SUPPLIER  "
            sFilterQuery &= "WHERE PHAMEDSTOCK.ITD_EXPDATE >= SYSDATE "
            sFilterQuery &= "AND PHAMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "
            sFilterQuery &= "AND PHAMEDSTOCK.SU_CODE=SUPPLIER.SU_CODE "

            ' A blank or whitespace-only ItCode or OuCode adds no filter. A Nothing argument
            ' raises an exception in Trim, and the Catch block then returns Nothing.
            If (ItCode.Trim.Length > 0) Then
                sFilterQuery &= "AND PHAMEDSTOCK.IT_CODE=? "
                DaCmd.Parameters.AddWithValue("?", ItCode)
            End If

            If (OuCode.Trim.Length > 0) Then
                sFilterQuery &= "AND PHAMEDSTOCK.OU_CODE=? "
                DaCmd.Parameters.AddWithValue("?", OuCode)
            End If

            ' For a central-hospital setup, rows are also limited to the hospital code held in the
            ' session. This parameter is added last to match its marker's position after the item
            ' and outlet filters.
            If (GetHospitalSettings.CentralHospital = True) Then
                sFilterQuery &= "AND PHC_MHCODE=? "
                DaCmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
            End If

            sFilterQuery &= "AND (NVL(PHAMEDSTOCK.ITN_QTY,0)>0 OR NVL(PHAMEDSTOCK.ITN_LOOSE,0)>0)  "
            ' Sorting by expiry date puts the batches that expire soonest first.
            sFilterQuery &= "ORDER BY PHAMEDSTOCK.ITD_EXPDATE   "
            DaCmd.CommandText = sFilterQuery
            Using DaRdr As OleDb.OleDbDataReader = DaCmd.ExecuteReader()
                ReAgConspTbl.Load(DaRdr)
            End Using
            Return ReAgConspTbl
        Catch ex As Exception
            DataConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            DaCmd.Dispose()
            DaCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the MULTIHOSPITAL automatic consumption date as dd/MM/yyyy, or "NODATA" when that
    ''' column is null, for an active hospital MH_Code. When the hospital is not flagged as central
    ''' it returns an empty string; when no active row matches, ExecuteScalar yields Nothing and
    ''' Nothing is returned.
    ''' </summary>
    Public Function GetConspDate(Optional ByVal MH_Code As String = "") As String
        Dim DataConnection As New AppSettings
        Dim ConspDatTbl As New DataTable
        Dim DaCmd As New OleDb.OleDbCommand
        Dim DaCon As New OleDb.OleDbConnection
        Dim sCheckCentralHospital As String = ""
        Dim sFilterQuery As String = ""
        Dim ConspDate As String = ""

        Try
            DaCon.ConnectionString = DataConnection.GetConnectionString
            DaCon.Open()
            sClinicalUser = DataConnection.GetClinicalUser()
            DaCmd.Connection = DaCon

            sCheckCentralHospital = "SELECT HOSPITAL.HOC_CENTRALHOSPITAL from hospital"
            DaCmd.CommandText = sCheckCentralHospital
            ' Reads the central-hospital flag from the first row ExecuteScalar returns. Only a
            ' trimmed value of "Y" leads to the MULTIHOSPITAL lookup.
            Dim sCheckCentralHospitalValtmp = DaCmd.ExecuteScalar()
            If sCheckCentralHospitalValtmp.ToString.Trim() = "Y" Then
                sCheckCentralHospital = "SELECT NVL(TO_CHAR(MHD_INDAUTOCONSDATE,'dd/MM/yyyy'),'NODATA') MHD_INDAUTOCONSDATE from MULTIHOSPITAL where MHC_STATUS='Y' and MH_CODE=?"
                DaCmd.CommandText = sCheckCentralHospital
                ' The parameter is added only in this branch, because the earlier HOSPITAL query
                ' has no markers.
                DaCmd.Parameters.AddWithValue("?", MH_Code.Trim())
                ConspDate = DaCmd.ExecuteScalar()
            End If

            DaCon.Close()
            Return ConspDate
        Catch ex As Exception
            DataConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            DaCmd.Dispose()
            DaCon.Dispose()
        End Try


    End Function


    ''' <summary>
    ''' Returns stock rows for the session's indent outlet with batch, expiry, quantities and two
    ''' valuations: MRPAMOUNT at MRP and AMOUNT at purchase rate. When strcond is not 1, the rows
    ''' are limited to the item code in stext.
    ''' </summary>
    Public Function GetStockItem(ByVal stext As String, ByVal strcond As Integer) As DataTable
        Dim DataConnection As New AppSettings
        Dim StrTbl As New DataTable
        Dim SqlCmd As New OleDb.OleDbCommand
        Dim SqlCon As New OleDb.OleDbConnection
        Dim sQuery As String = ""
        Try
            SqlCon.ConnectionString = DataConnection.GetConnectionString
            SqlCon.Open()
            SqlCmd.Connection = SqlCon

            ' SLNO numbers rows by description in descending order, separately from the final
            ' ascending ORDER BY. In the valuations, DECODE turns 0 or NULL pack, strip and break
            ' quantities into 1. Full units are priced by type: 'N' uses the rate as is, 'B'
            ' divides by pack and strip, and any other type divides by strip. Loose units are
            ' further divided by ITN_BREAKQTY. Example with type 'B', MRP 100, pack 2, strip 10,
            ' qty 3, break 5 and loose 4: 100/2/10*3 = 15, plus 100/5/2/10*4 = 4, giving MRPAMOUNT
            ' 19.
            sQuery =
                " SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC DESC) SLNO , " _
                & "  INITCAP(MEDDESC.ITC_DESC) ITC_DESC ,INITCAP(MEDDESC.ITC_ALIAS) ITC_ALIAS , " _
                & "  PHAMEDSTOCK.ITC_BATCHNO, " _
                & "  TO_CHAR (PHAMEDSTOCK.ITD_EXPDATE,'dd/MM/yyyy') ITD_EXPDATE, " _
                & "  NVL(PHAMEDSTOCK.ITN_QTY,0) ITN_QTY, " _
                & "  NVL(PHAMEDSTOCK.ITN_LOOSE,0) ITN_LOOSE,nvl(PHAMEDSTOCK.ITN_MRP,0) ITN_MRP,nvl(PHAMEDSTOCK.ITN_PRATE,0) ITN_PRATE, " _
                & "  (NVL(DECODE( NVL(PHAMEDSTOCK.ITN_QTY,0), 0,0, DECODE( PHAMEDSTOCK.ITC_MRPTYPE, 'N', PHAMEDSTOCK.ITN_MRP, 'B', PHAMEDSTOCK.ITN_MRP   / DECODE(NVL(PHAMEDSTOCK.ITN_PACK,0),0,1,PHAMEDSTOCK.ITN_PACK) / DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,0),0,1,PHAMEDSTOCK.ITN_STRIP), PHAMEDSTOCK.ITN_MRP / DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,0),0,1,PHAMEDSTOCK.ITN_STRIP) ) * (PHAMEDSTOCK.ITN_QTY) ) + DECODE((PHAMEDSTOCK.ITN_LOOSE ), 0,0, DECODE( PHAMEDSTOCK.ITC_MRPTYPE, 'N', PHAMEDSTOCK.ITN_MRP / DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) , 'B', PHAMEDSTOCK.ITN_MRP / DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) / DECODE(NVL(PHAMEDSTOCK.ITN_PACK,0),0,1,PHAMEDSTOCK.ITN_PACK) / DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,0),0,1,PHAMEDSTOCK.ITN_STRIP) , PHAMEDSTOCK.ITN_MRP / DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,0),0,1,PHAMEDSTOCK.ITN_STRIP) / DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) ) * (PHAMEDSTOCK.ITN_LOOSE)),0)) MRPAMOUNT, " _
                & "  (NVL(DECODE(NVL(PHAMEDSTOCK.ITN_QTY,0), 0,0, DECODE(PHAMEDSTOCK.ITC_PURTYPE, 'N', PHAMEDSTOCK.ITN_PRATE, 'B', PHAMEDSTOCK.ITN_PRATE / DECODE(NVL(PHAMEDSTOCK.ITN_PACK,0),0,1,PHAMEDSTOCK.ITN_PACK) / DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,0),0,1,PHAMEDSTOCK.ITN_STRIP), PHAMEDSTOCK.ITN_PRATE / DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,0),0,1,PHAMEDSTOCK.ITN_STRIP) ) * (PHAMEDSTOCK.ITN_QTY) ) + DECODE((PHAMEDSTOCK.ITN_LOOSE ) , 0,0, DECODE( PHAMEDSTOCK.ITC_PURTYPE, 'N', PHAMEDSTOCK.ITN_PRATE / DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) ,'B', PHAMEDSTOCK.ITN_PRATE / DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) / DECODE(NVL(PHAMEDSTOCK.ITN_PACK,0),0,1,PHAMEDSTOCK.ITN_PACK) / DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,0),0,1,PHAMEDSTOCK.ITN_STRIP), PHAMEDSTOCK.ITN_PRATE/ DECODE(NVL(PHAMEDSTOCK.ITN_STRIP,0),0,1,PHAMEDSTOCK.ITN_STRIP)/ DECODE(NVL(MEDDESC.ITN_BREAKQTY,0),0,1,MEDDESC.ITN_BREAKQTY) ) * (PHAMEDSTOCK.ITN_LOOSE)),0)) AMOUNT " _
                & "FROM MEDDESC, " _
                & "  PHAMEDSTOCK, " _
                & "  PHAMEDDETL " _
                & "WHERE PHAMEDSTOCK.IT_CODE = MEDDESC.IT_CODE " _
                & "AND PHAMEDSTOCK.IT_CODE(+)=PHAMEDDETL.IT_CODE " _
                & "AND PHAMEDSTOCK.OU_CODE(+)=PHAMEDDETL.OU_CODE"
            ' With the outlet's ZeroStock setting on, items that have neither quantity on hand nor
            ' loose stock are excluded.
            If (GetOutletSettings("", "").ZeroStock = True) Then
                sQuery = sQuery & "   AND ( PHAMEDDETL.ITN_QOH > 0 OR PHAMEDDETL.ITN_LOSSE >0  ) "
            End If
            ' The outlet code comes from the session key IndentOutletCode and is always the first
            ' bound parameter.
            sQuery = sQuery & "   AND PHAMEDDETL.OU_CODE=? "
            SqlCmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("IndentOutletCode")))
            ' stext is bound as a single value, so the IN clause matches one item code exactly. A
            ' Nothing stext is bound as an empty string.
            If (strcond <> "1") Then
                sQuery = sQuery & " AND PHAMEDDETL.IT_CODE IN  ( ? ) "
                SqlCmd.Parameters.AddWithValue("?", If(stext, ""))
            End If
            sQuery = sQuery & "ORDER BY  itc_desc   "


            SqlCmd.CommandText = sQuery

            Using SqlDaRdr As OleDb.OleDbDataReader = SqlCmd.ExecuteReader()
                StrTbl.Load(SqlDaRdr)
            End Using
            Return StrTbl

        Catch ex As Exception
            DataConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            SqlCmd.Dispose()
            SqlCon.Dispose()
        End Try

    End Function


#End Region
    ''' <summary>
    ''' Returns the salutation and patient name joined by " . " with initial capitals, for example
    ''' "Mr . John Smith" style output. It returns Nothing when no patient matches the number or
    ''' when the query fails.
    ''' </summary>
    Public Function GetPatientName(ByVal PatientId As String) As String
        Dim DataConnection As New AppSettings
        Dim PatientTb As New DataTable
        Dim PatientCmd As New OleDb.OleDbCommand
        Dim PatientCon As New OleDb.OleDbConnection
        Dim sQuery As String = ""

        Try
            PatientCon.ConnectionString = DataConnection.GetConnectionString

            PatientCon.Open()
            PatientCmd.Connection = PatientCon

            sQuery = "  select   initcap( sac_desc   || ' . '  ||  ptc_ptname  ) name from patient , Salutation where patient .sa_code = salutation.sa_code and patient .pt_no = ? "

            PatientCmd.CommandText = sQuery
            PatientCmd.Parameters.AddWithValue("?", If(PatientId, ""))

            Dim returnValue = PatientCmd.ExecuteScalar()

            ' ExecuteScalar returns Nothing when there is no row, and CType passes that through as
            ' a Nothing string.
            Return CType(returnValue, String)
        Catch ex As Exception
            DataConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            PatientCmd.Dispose()
            PatientCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a mixed-type result that callers must inspect by type. The string "ISSUED" means a
    ''' detail row is marked, "CANCEL" means a row is cancelled and none is marked, "NODATA" means
    ''' no rows exist, True means rows exist with neither flag, and False means an exception
    ''' occurred.
    ''' </summary>
    Public Function CheckForCancelReturnStatus(ByVal _storeRetDto As StoreNewReturnDto) As Object
        Dim DataConnection As New AppSettings
        Dim StrTbl As New DataTable
        Dim Command As New OleDb.OleDbCommand
        Dim Connection1 As New OleDb.OleDbConnection
        Dim sQuery As String = ""
        Try
            Connection1.ConnectionString = DataConnection.GetConnectionString
            Connection1.Open()
            Command.Connection = Connection1
            ' NVL turns null flags into 'N', so only an explicit 'Y' in either column affects the
            ' outcome.
            sQuery = "select NVL(STORERETDETL.SMC_CANCEL,'N') STATUS,NVL(STORERETDETL.SMC_MARK,'N')  SMC_MARK FROM  STORERETDETL where SMC_SLNO=?"
            Command.CommandText = sQuery
            ' Appending "" turns a Nothing serial number into an empty string before binding.
            Command.Parameters.AddWithValue("?", _storeRetDto.StoreRetSlno & "")
            Using Reader As OleDb.OleDbDataReader = Command.ExecuteReader()
                StrTbl.Load(Reader)
            End Using

            If (StrTbl.Rows.Count > 0) Then
                ' The marked check runs first, so a row that is both marked and cancelled reports
                ' "ISSUED". Both checks look across every returned detail row, so one flagged row
                ' decides the result.
                If (StrTbl.Select("SMC_MARK='Y'").Count > 0) Then
                    Return "ISSUED"
                ElseIf (StrTbl.Select("STATUS='Y'").Count > 0) Then
                    Return "CANCEL"
                Else
                    Return True
                End If
            Else
                Return "NODATA"
            End If
        Catch ex As Exception
            DataConnection.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name _
            & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Command.Dispose()
            Connection1.Dispose()
        End Try
    End Function

End Class
